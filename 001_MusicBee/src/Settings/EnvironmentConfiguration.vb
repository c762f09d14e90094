' Loads and saves application-wide environment settings held in shared fields: Load reads them
' from an ApplicationSettings store, and Save writes them back through an XmlStreamWriter under
' the same keys. Load fills the outer class's fields, applies defaults and upgrade fixes, and then
' hands the same store to the nested ExternalTools, Internet, ApplicationLock and AutoShutdown
' classes. Save mirrors Load in the same order. Because Save reads fields that Load creates, such
' as CustomInvalidCharMapping and PluginState, Load must run first. When WindowsCE is True, the
' bodies of Load and Save compile to nothing.
#If WindowsCE = False Then
Imports System.Threading
Imports MusicBee.Media
Imports MusicBee.Media.File.Tagging
Imports MusicBee.PlugIn

Imports System.Net
Imports Win32
#End If

Namespace Settings

Friend Class EnvironmentConfiguration

#If WindowsCE = False Then
    Public Shared StartupWindow As ApplicationWindowType
    Public Shared StartupLibraryPath As FolderLocation
    Public Shared CustomSortTagUpgradeMapping As String
    Public Shared PromptLibrarySelection As Boolean
    Public Shared OriginalSettingsPath As FolderLocation
    Public Shared IconPath As Url
    ''' <summary>
    ''' Holds absolute paths in memory but is stored as paths relative to the portable resolver.
    ''' Load appends to it without clearing it first.
    ''' </summary>
    Public Shared KnownLibraryPaths As New List(Of String)()

    ''' <summary>
    ''' Ten replacement characters: slots 0 to 8 belong to the nine characters matched in
    ''' MappedInvalidChar, and slot 9 is used for any other character.
    ''' </summary>
    Public Shared InvalidCharMapping(9) As Char

    ''' <summary>
    ''' Each pair maps one source character to a replacement string. Load builds it from two
    ''' parallel stored lists, and Save splits it back into those two lists.
    ''' </summary>
    Public Shared CustomInvalidCharMapping() As KeyValuePair(Of Char, String)


    Public Shared CachedArtworkImageSize As Integer
    Public Const CachedArtworkImageSizeBuffer As Double = 1.25 ' makes sure the images are a little larger so that they don't have to be resized during runtime


    Public Shared EnableShellContextMenu As Boolean
    Public Shared AssociatedFileTypes As List(Of String)
    Public Shared PodcastsNotificationState As NotificationState
    Public Shared PodcastsNewAddedFileCount As Integer
    Public Shared PodcastsLastSavedCount As Integer
    Public Shared InboxNotificationState As NotificationState
    ''' <summary>
    ''' Both plugin panel dictionaries are keyed by the plugin state Id. Load adds an entry only for
    ''' a non-zero height or a non-empty header, so Save writes these values only for plugins that
    ''' have an entry.
    ''' </summary>
    Public Shared ReadOnly PluginPanelHeader As New Dictionary(Of Integer, String)
    Public Shared ReadOnly PluginPanelHeight As New Dictionary(Of Integer, Integer)
    Public Shared PluginState As List(Of PluginState)
    Public Shared CheckForUpdates As Boolean
    ''' <summary>
    ''' Set once the Equaliser folder has been handled outside portable mode. It is saved, so the
    ''' copy below is not attempted again in later sessions.
    ''' </summary>
    Private Shared filesMovedToWriteableFolder As Boolean
    Public Shared LastCheckedVersion As String
    Public Shared InitialFileOpenPath As FolderLocation

    Public Shared MusicianCreditsWarning As Integer
    ''' <summary>
    ''' EncodingThreadCount and EncodingPriority are resolved together in Load; a non-positive
    ''' stored count also forces Normal priority.
    ''' </summary>
    Public Shared EncodingThreadCount As Integer
    Public Shared EncodingPriority As ThreadPriority

    Public Shared ClipboardTrackInfoLine As NamingConvention


#End If

    Public Shared Sub Load(ByVal appSettings As ApplicationSettings)
#If WindowsCE = False Then
        ' Library paths are read only on a normal start, not on first initialisation or a v2.5
        ' upgrade; in those cases these fields keep their defaults.
        If UserConfiguration.IsFirstInitialisation = False AndAlso UserConfiguration.IsV25Upgrade = False Then
            OriginalSettingsPath = New FolderLocation(appSettings.GetString("ENV_OrigSetPath"))
            ' In portable mode, if the application data folder has moved since the last save,
            ' remapping is enabled from the old folder to the new one. This must come before any
            ' GetAbsolutePath call below, so that library and plugin paths resolve to the new
            ' location.
            If EnvironmentSettings.PortableMode = True AndAlso OriginalSettingsPath <> EnvironmentSettings.ApplicationDataPath AndAlso OriginalSettingsPath.IsEmpty = False Then EnvironmentSettings.PortableUrlResolver.EnableRemap(OriginalSettingsPath, EnvironmentSettings.ApplicationDataPath)

            StartupLibraryPath = CType(EnvironmentSettings.PortableUrlResolver.GetAbsolutePath(appSettings.GetString("ENV_LibPath")), FolderLocation)

            PromptLibrarySelection = appSettings.GetBoolean("ENV_PromptLib")
            For Each locationRelativePath As String In appSettings.GetStringList("ENV_KnownLib.string")
                KnownLibraryPaths.Add(EnvironmentSettings.PortableUrlResolver.GetAbsolutePath(locationRelativePath))
            Next
        End If

        filesMovedToWriteableFolder = appSettings.GetBoolean("ENV_EqWriteable")
        ' Outside portable mode, the Equaliser folder is copied from the startup folder into
        ' application data, but only if it is not already there. The flag is set True even when
        ' the folder already existed.
        If EnvironmentSettings.PortableMode = False AndAlso filesMovedToWriteableFolder = False Then
            Dim eqDirectoryPath As FolderLocation = FolderLocation.BuildPath(EnvironmentSettings.ApplicationDataPath, "Equaliser")
            If NativeIO.Directory.Exists(eqDirectoryPath) = False Then NativeIO.Directory.Copy(FolderLocation.BuildPath(EnvironmentSettings.StartupPath, "Equaliser"), eqDirectoryPath, True)
            filesMovedToWriteableFolder = True
        End If

        Dim tagList As New List(Of TagCodeValuePair)
        ' There are sixteen custom tag slots, read from keys TagCustom1Id to TagCustom16Id; the
        ' zero-based slot number is what GetTagCode receives.
        For customTagNum As Integer = 0 To 15
            Dim customTag As String = appSettings.GetString("TagCustom" & (customTagNum + 1) & "Id")
            Select Case customTag
                ' A slot holding one of these names is queued for upgrade. For example, if
                ' TagCustom3Id is "Language", the pair added is (GetTagCode(2), "Language").
                Case "Title Sort-Order", "Album Sort-Order", "Album Artist Sort-Order", "Artist Sort-Order", "Composer Sort-Order", "Language", "Original Artist", "Original Album", "Original Year"
                    tagList.Add(New TagCodeValuePair(CustomTags.GetTagCode(customTagNum), customTag))
                ' The musician credits slot is not queued; it is recorded as the deprecated field
                ' instead.
                Case "Musician Credits List"
                    CustomTags.MusicianCreditsDeprecatedField = CustomTags.GetTagCode(customTagNum)
            End Select
        Next
        CustomSortTagUpgradeMapping = appSettings.GetString("CustomSortTagUpgradeMapping")
        ' Runs after the loop so that the upgrade receives every matching slot at once.
        CustomTags.InitialiseCustomTagUpgrade(tagList)

        EnvironmentSettings.CacheExpiryDateTime = appSettings.GetLong("SystemCacheExpiryDateTime")


        StartupWindow = CType(appSettings.GetInteger("SystemStartupDock"), ApplicationWindowType)
        EnableShellContextMenu = appSettings.GetBoolean("SystemReAssociateFileTypesOnStartup")
        IconPath = CType(appSettings.GetString("SystemIconPath"), Url)
        CheckForUpdates = appSettings.GetBoolean("SystemCheckForUpdates")
        LastCheckedVersion = appSettings.GetString("SystemLastCheckedVersion")
        MusicianCreditsWarning = appSettings.GetInteger("ENV_MusicianCreditsWarning")
        PodcastsLastSavedCount = appSettings.GetInteger("ENV_PodcastCount")
        PodcastsNotificationState = CType(appSettings.GetInteger("ENV_PodcastNotifyState"), NotificationState)
        ' An Active podcast notification is not carried into a new session; it is restored as
        ' Inactive. The inbox state below follows the same rule.
        If PodcastsNotificationState = NotificationState.Active Then PodcastsNotificationState = NotificationState.Inactive

        InboxNotificationState = CType(appSettings.GetInteger("ENV_InboxNotifyState"), NotificationState)
        If InboxNotificationState = NotificationState.Active Then
            InboxNotificationState = NotificationState.Inactive
        End If

        AssociatedFileTypes = appSettings.GetStringList("SystemAssociatedFileTypes.string")

        'Compatibility with v2.5
        InvalidCharMapping = appSettings.GetCharList("SystemInvalidCharMapping.char").ToArray()
        ' A stored list shorter than ten is padded. Array.Resize fills the new slots with Chr(0),
        ' and the loop turns every Chr(0) in the array into a space. For example, nine stored
        ' characters leave slot 9, the fallback, as a space.
        If InvalidCharMapping.Length < 10 Then
            Array.Resize(InvalidCharMapping, 10)
            For i As Integer = 0 To InvalidCharMapping.Length - 1
                If InvalidCharMapping(i) = Nothing Then InvalidCharMapping(i) = " "c
            Next
        End If

        Dim invalidCharList As List(Of Char) = appSettings.GetCharList("SystemCustomInvalidFromMapping.char")
        Dim mappingList As List(Of String) = appSettings.GetStringList("SystemCustomInvalidToMapping.string")

        ' Pairs are built only up to the shorter of the two lists. For example, three source
        ' characters and two replacements give two pairs, and the third character is dropped.
        Dim count As Integer = invalidCharList.Count
        If mappingList.Count < invalidCharList.Count Then count = mappingList.Count
        ' When either list is empty, count is 0 and ReDim with bound -1 gives an empty array,
        ' which Save then skips.
        ReDim CustomInvalidCharMapping(count - 1)

        For i As Integer = 0 To count - 1
            CustomInvalidCharMapping(i) = New KeyValuePair(Of Char, String)(invalidCharList.Item(i), mappingList.Item(i))
        Next

        EncodingThreadCount = appSettings.GetInteger("SystemEncodingThreadCount")
        ' A zero or negative count means one thread fewer than the processor count, with a minimum
        ' of one. For example, 4 processors give 3, and 1 processor gives 0, which becomes 1. Save
        ' writes the resolved count, so the next Load takes the stored-priority branch.
        If EncodingThreadCount <= 0 Then
            EncodingThreadCount = System.Environment.ProcessorCount - 1
            If EncodingThreadCount = 0 Then EncodingThreadCount = 1
            EncodingPriority = ThreadPriority.Normal
        Else
            EncodingPriority = CType(appSettings.GetInteger("SystemEncodingPriority"), ThreadPriority)
        End If

        PluginState = New List(Of PluginState)
        ' Each stored plugin State group is read. Its Id is resolved to an absolute path, and
        ' groups whose Id resolves to Nothing are skipped.
        For Each plugin As List(Of XmlField) In appSettings.GetFilteredGroup("SystemPlugin.State")
            Dim pluginId As String = EnvironmentSettings.PortableUrlResolver.GetAbsolutePath(appSettings.GetString("SystemPlugin.State.Id", plugin))
            If pluginId IsNot Nothing Then
                Dim state As New PluginState(CType(pluginId, Url), appSettings.GetString("SystemPlugin.State.Name", plugin), appSettings.GetString("SystemPlugin.State.Description", plugin), appSettings.GetBoolean("SystemPlugin.State.Enabled", plugin), appSettings.GetInteger("SystemPlugin.State.ConfigHeight", plugin))
                PluginState.Add(state)

                Dim panelHeight As Integer = appSettings.GetInteger("SystemPlugin.State.PanelHeight", plugin)
                ' For an Integer, comparing with Nothing is comparing with 0, so a panel height of
                ' zero leaves no dictionary entry.
                If panelHeight <> Nothing Then PluginPanelHeight(state.Id) = panelHeight

                Dim panelHeader As String = appSettings.GetString("SystemPlugin.State.PanelHeader", plugin)
                If String.IsNullOrEmpty(panelHeader) = False Then PluginPanelHeader(state.Id) = panelHeader
            End If
        Next

        CachedArtworkImageSize = appSettings.GetInteger("SystemArtworkSmallSize")
        ' When no size is stored, it is derived from the navigator artwork scale. For example,
        ' scale 0.5 at DpiScale 1 gives 75 + 75 = 150, and 150 × 1.25 = 187.5, which CInt rounds
        ' to the even value 188.
        If CachedArtworkImageSize = Nothing Then CachedArtworkImageSize = CInt((CInt((75 + 150 * appSettings.GetDouble("NavigatorArtworkScale")) * Display.DpiScale) * CachedArtworkImageSizeBuffer))

        InitialFileOpenPath = appSettings.GetFolderLocation("NavigatorInitialFileOpenPath")

        ClipboardTrackInfoLine = New NamingConvention(appSettings.GetNamingRules("SystemClipboardTrackInfoLine1.NamingRule"))
        ' If no rules are stored, the clipboard line defaults to Artist, then " - ", then Title.
        If ClipboardTrackInfoLine.Rules.Length = 0 Then ClipboardTrackInfoLine = New NamingConvention(New NamingRule() {New NamingRule(TagCode.Artist, " - "), New NamingRule(TagCode.Title)})

        ' The nested sections load last and read from the same settings store.
        ExternalTools.Load(appSettings)
        Internet.Load(appSettings)
        ApplicationLock.Load(appSettings)
        AutoShutdown.Load(appSettings)
#End If
    End Sub

    Public Shared Sub Save(ByVal writer As XmlStreamWriter)
#If WindowsCE = False Then
        ' The current application data path is saved so that the next portable-mode Load can
        ' detect a moved folder and remap paths.
        writer.WriteValue("ENV_OrigSetPath", EnvironmentSettings.ApplicationDataPath.ToString)
        ' Library paths are written relative to the portable resolver, which is the reverse of the
        ' GetAbsolutePath calls in Load.
        writer.WriteValue("ENV_LibPath", EnvironmentSettings.PortableUrlResolver.GetRelativePath(CStr(StartupLibraryPath)))
        writer.WriteValue("ENV_PromptLib", PromptLibrarySelection)
        writer.WriteStartElement("ENV_KnownLib")
        For Each location As String In KnownLibraryPaths
            writer.WriteValue("string", EnvironmentSettings.PortableUrlResolver.GetRelativePath(location))
        Next
        writer.WriteEndElement()


        writer.WriteValue("SystemCacheExpiryDateTime", EnvironmentSettings.CacheExpiryDateTime)

        writer.WriteValue("CustomSortTagUpgradeMapping", CustomSortTagUpgradeMapping)

        writer.WriteValue("SystemStartupDock", CInt(StartupWindow))
        writer.WriteValue("SystemReAssociateFileTypesOnStartup", EnableShellContextMenu)
        writer.WriteValue("SystemIconPath", CStr(IconPath))
        writer.WriteValue("SystemCheckForUpdates", CheckForUpdates)
        writer.WriteValue("SystemLastCheckedVersion", LastCheckedVersion)
        writer.WriteValue("ENV_MusicianCreditsWarning", MusicianCreditsWarning)
        writer.WriteValue("ENV_PodcastCount", PodcastsLastSavedCount)
        ' A state of None is not written at all; Load then gets whatever GetInteger returns for a
        ' missing key.
        If PodcastsNotificationState <> NotificationState.None Then writer.WriteValue("ENV_PodcastNotifyState", CInt(PodcastsNotificationState))
        If InboxNotificationState <> NotificationState.None Then writer.WriteValue("ENV_InboxNotifyState", CInt(InboxNotificationState))

        writer.WriteValue("SystemAssociatedFileTypes", AssociatedFileTypes)
        writer.WriteValue("SystemInvalidCharMapping", New List(Of Char)(InvalidCharMapping))

        ' The custom mapping is written as two parallel lists in the same order, so that Load's
        ' pairing by index rebuilds each pair.
        If CustomInvalidCharMapping.Length > 0 Then
            Dim fromList As New List(Of Char)
            Dim toList As New List(Of String)
            For i As Integer = 0 To CustomInvalidCharMapping.Length - 1
                fromList.Add(CustomInvalidCharMapping(i).Key)
                toList.Add(CustomInvalidCharMapping(i).Value)
            Next
            writer.WriteValue("SystemCustomInvalidFromMapping", fromList)
            writer.WriteValue("SystemCustomInvalidToMapping", toList)
        End If

        writer.WriteValue("SystemEncodingThreadCount", EncodingThreadCount)
        writer.WriteValue("SystemEncodingPriority", CInt(EncodingPriority))

        ' One State element is written per plugin. ConfigHeight is written only when it is
        ' non-zero, and panel values only when the dictionaries hold them.
        writer.WriteStartElement("SystemPlugin")
        For Each plugin As PluginState In PluginState
            writer.WriteStartElement("State")
            writer.WriteUrl("Id", plugin.Url)
            writer.WriteValue("Name", plugin.Title)
            writer.WriteValue("Description", plugin.Description)
            writer.WriteValue("Enabled", plugin.Enabled)
            If plugin.SettingsPanelHeight <> 0 Then writer.WriteValue("ConfigHeight", plugin.SettingsPanelHeight)

            Dim panelHeight As Integer
            If PluginPanelHeight.TryGetValue(plugin.Id, panelHeight) Then
                writer.WriteValue("PanelHeight", panelHeight)
            End If
            Dim panelHeader As String
            If PluginPanelHeader.TryGetValue(plugin.Id, panelHeader) Then
                writer.WriteValue("PanelHeader", panelHeader)
            End If

            writer.WriteEndElement()
        Next
        writer.WriteEndElement()

        writer.WriteValue("SystemArtworkSmallSize", CachedArtworkImageSize)
        writer.WriteValue("NavigatorInitialFileOpenPath", CStr(InitialFileOpenPath))
        writer.WriteValue("SystemClipboardTrackInfoLine1", ClipboardTrackInfoLine.Rules)

        writer.WriteValue("ENV_EqWriteable", filesMovedToWriteableFolder)

        ExternalTools.Save(writer)
        Internet.Save(writer)
        ApplicationLock.Save(writer)
        AutoShutdown.Save(writer)
#End If
    End Sub

#If WindowsCE = False Then

    ''' <summary>
    ''' Each of the nine characters in the cases has a fixed slot, and every other character shares
    ''' slot 9. For example, ':' returns InvalidCharMapping(4).
    ''' </summary>
    Public Shared ReadOnly Property MappedInvalidChar(ByVal sourceChar As Char) As Char
        Get
            Select Case sourceChar
                Case """"c
                    Return InvalidCharMapping(0)
                Case "<"c
                    Return InvalidCharMapping(1)
                Case ">"c
                    Return InvalidCharMapping(2)
                Case "|"c
                    Return InvalidCharMapping(3)
                Case ":"c
                    Return InvalidCharMapping(4)
                Case "*"c
                    Return InvalidCharMapping(5)
                Case "?"c
                    Return InvalidCharMapping(6)
                Case "\"c
                    Return InvalidCharMapping(7)
                Case "/"c
                    Return InvalidCharMapping(8)
                Case Else
                    Return InvalidCharMapping(9)
            End Select
        End Get
    End Property

#End If

    ''' <summary>
    ''' Holds the auto-shutdown choice: the mode, the trigger, and two times stored as integer
    ''' milliseconds. Activated and Triggered are runtime flags that Save never writes.
    ''' </summary>
    Friend Class AutoShutdown
        Public Shared ShutdownMode As ShutdownMode
        Public Shared ShutdownTrigger As ShutdownTrigger
        Public Shared ShutdownPeriod As Duration
        Public Shared ShutdownFadeStart As TimePoint
        Public Shared Activated As Boolean = False
        Public Shared Triggered As Boolean = False

        Public Shared Sub Load(ByVal appSettings As ApplicationSettings)
            ShutdownMode = CType(appSettings.GetInteger("SystemShutdownMode"), ShutdownMode)
            ShutdownTrigger = CType(appSettings.GetInteger("SystemShutdownTrigger"), ShutdownTrigger)
            ' The stored integer is passed to the Duration constructor, and Save writes
            ' MilliSeconds back, so the value round-trips as milliseconds.
            ShutdownPeriod = New Duration(appSettings.GetInteger("SystemShutdownPeriod"))
            ShutdownFadeStart = New TimePoint(appSettings.GetInteger("SystemShutdownFadeStart"))
        End Sub

        Public Shared Sub Save(ByVal writer As XmlStreamWriter)
            writer.WriteValue("SystemShutdownMode", CInt(ShutdownMode))
            writer.WriteValue("SystemShutdownTrigger", CInt(ShutdownTrigger))
            writer.WriteValue("SystemShutdownPeriod", ShutdownPeriod.MilliSeconds)
            writer.WriteValue("SystemShutdownFadeStart", ShutdownFadeStart.MilliSeconds)
        End Sub
    End Class

    ''' <summary>
    ''' Holds the lock mode, a web-access switch and the password, each read and written under its
    ''' own SystemLock key.
    ''' </summary>
    Friend Class ApplicationLock
        Public Shared Password As String
        Public Shared LockMode As ApplicationLockMode
        Public Shared DisableWebAccess As Boolean

        Public Shared Sub Load(ByVal appSettings As ApplicationSettings)
            Password = appSettings.GetString("SystemLockPassword")
            LockMode = CType(appSettings.GetInteger("SystemLockMode"), ApplicationLockMode)
            DisableWebAccess = appSettings.GetBoolean("SystemLockWebAccess")
        End Sub

        Public Shared Sub Save(ByVal writer As XmlStreamWriter)
            writer.WriteValue("SystemLockMode", CInt(LockMode))
            writer.WriteValue("SystemLockWebAccess", DisableWebAccess)
            writer.WriteValue("SystemLockPassword", Password)
        End Sub
    End Class

    ''' <summary>
    ''' Eight tool slots, 0 to 7, are kept in parallel arrays. The key prefix is
    ''' "SystemExternalTool" for slot 0 and "SystemExternalTool2" to "SystemExternalTool8" for the
    ''' others.
    ''' </summary>
    Public Class ExternalTools
        Public Shared ToolName(7) As String
        Public Shared ToolLocation(7) As Url
        Public Shared ToolParameters(7) As String
        Public Shared ToolWaitForExit(7) As Boolean
        Public Shared EditorLocation As Url

        Public Shared Sub Load(ByVal appSettings As ApplicationSettings)
            For i As Integer = 0 To 7
                Dim prefix As String = "SystemExternalTool" & If(i = 0, "", (i + 1).ToString)
                ToolName(i) = appSettings.GetString(prefix & "Name")
                ToolLocation(i) = CType(appSettings.GetString(prefix & "Location"), Url)
                ToolParameters(i) = appSettings.GetString(prefix & "Parameters")
                ToolWaitForExit(i) = appSettings.GetBoolean(prefix & "WaitForExit")
            Next i
            EditorLocation = CType(appSettings.GetString("SystemExternalEditorLocation"), Url)
        End Sub

        Public Shared Sub Save(ByVal writer As XmlStreamWriter)
            For i As Integer = 0 To 7
                ' Only slots with a name are written. An unnamed slot's location, parameters and
                ' wait flag are not saved at all.
                If String.IsNullOrEmpty(ToolName(i)) = False Then
                    Dim prefix As String = "SystemExternalTool" & If(i = 0, "", (i + 1).ToString)
                    writer.WriteValue(prefix & "Name", ToolName(i))
                    writer.WriteValue(prefix & "Location", CStr(ToolLocation(i)))
                    writer.WriteValue(prefix & "Parameters", ToolParameters(i))
                    writer.WriteValue(prefix & "WaitForExit", ToolWaitForExit(i))
                End If
            Next i
            writer.WriteValue("SystemExternalEditorLocation", CStr(EditorLocation))
        End Sub

    End Class

    ''' <summary>
    ''' Holds the proxy, the custom web links, the download folders and naming rules, and the
    ''' connection limit.
    ''' </summary>
    Friend Class Internet
        ''' <summary>
        ''' The arrays below are declared with an upper bound of 9, so each holds ten links, read
        ''' from keys FormNowPlayingCustom1 to FormNowPlayingCustom10.
        ''' </summary>
        Public Const CustomWebLinkCount As Integer = 9
        Public Shared UseProxy As Boolean
        Public Shared Proxy As System.Net.WebProxy
        Public Shared CustomWebLinkName(CustomWebLinkCount) As String
        Public Shared CustomWebLink(CustomWebLinkCount) As String
        Public Shared FreeDbServer As String
        Public Shared DownloadsMusicFolderPath, DownloadsArtworkFolderPath As FolderLocation
        ''' <summary>
        ''' Falls back to a Downloads folder under the library root when no music download folder is
        ''' set. The artwork property below does the same with Downloads\Artwork.
        ''' </summary>
        Public Shared ReadOnly Property DownloadsMusicEffectiveFolderPath As FolderLocation
            Get
                If DownloadsMusicFolderPath.IsEmpty = False Then Return DownloadsMusicFolderPath
                Return FolderLocation.BuildPath(Library.RootFolderPath, "Downloads")
            End Get
        End Property
        Public Shared ReadOnly Property DownloadsArtworkEffectiveFolderPath As FolderLocation
            Get
                If DownloadsArtworkFolderPath.IsEmpty = False Then Return DownloadsArtworkFolderPath
                Return FolderLocation.BuildPath(Library.RootFolderPath, "Downloads\Artwork")
            End Get
        End Property
        Public Shared DownloadsMusicFileNaming As New FileNamingConvention

        Public Shared DownloadsArtworkFileNaming As New FileNamingConvention

        Public Shared DownloadSaveTo As DownloadSaveTo
        Public Shared LastDownloadMoveToDirectory As FolderLocation

        ''' <summary>
        ''' Backed by ServicePointManager.DefaultConnectionLimit, which is process-wide, so setting
        ''' this property affects every connection that limit governs. Zero or negative values
        ''' become 1.
        ''' </summary>
        Public Shared Property MaxSimultaneousDownloads() As Integer
            Get
                Return ServicePointManager.DefaultConnectionLimit
            End Get
            Set(ByVal value As Integer)
                If value <= 0 Then
                    ServicePointManager.DefaultConnectionLimit = 1
                Else
                    ServicePointManager.DefaultConnectionLimit = value
                End If
            End Set
        End Property


        Public Shared Sub Load(ByVal appSettings As ApplicationSettings)
            UseProxy = appSettings.GetBoolean("NetworkUseProxy")

            Dim addr As String = appSettings.GetString("NetworkProxyAddress")
            ' With no stored address, a proxy without an address is created, so Save later skips
            ' writing NetworkProxyAddress.
            If String.IsNullOrEmpty(addr) Then
                Proxy = New System.Net.WebProxy
            Else
                If addr.IndexOf("://", StringComparison.Ordinal) = -1 Then addr = "http://" & addr
                Proxy = New System.Net.WebProxy(addr)
            End If
            ' Credentials are always assigned, even when the stored username and password are
            ' empty, so Save's Credentials check passes once Load has run.
            Proxy.Credentials = New System.Net.NetworkCredential(appSettings.GetString("NetworkUsername"), appSettings.GetString("NetworkPassword"))

            For i As Integer = 0 To CustomWebLinkCount
                CustomWebLinkName(i) = appSettings.GetString("FormNowPlayingCustom" & (i + 1) & "LinkName")
                CustomWebLink(i) = appSettings.GetString("FormNowPlayingCustom" & (i + 1) & "Link")
            Next
            MaxSimultaneousDownloads = appSettings.GetInteger("WebMaxSimultaneousDownloads")
            DownloadsMusicFolderPath = appSettings.GetFolderLocation("WebDownloadsMusicFolderPath")
            Dim musicDownloadNamingRules As NamingRule() = appSettings.GetNamingRules("WebDownloadsMusicFilenameRules.NamingRule")
            ' If no rules are stored, music downloads are named Artist, then " - ", then Title.
            If musicDownloadNamingRules.Length = 0 Then musicDownloadNamingRules = New NamingRule() {New NamingRule(TagCode.Artist, " - "), New NamingRule(TagCode.Title)}
            DownloadsMusicFileNaming.Rules = musicDownloadNamingRules


            DownloadsArtworkFolderPath = appSettings.GetFolderLocation("WebDownloadsArtworkFolderPath")
            Dim artworkDownloadNamingRules As NamingRule() = appSettings.GetNamingRules("WebDownloadsArtworkFilenameRules.NamingRule")
            ' If no rules are stored, artwork downloads are named Album, then " - ", then
            ' AlbumArtist.
            If artworkDownloadNamingRules.Length = 0 Then artworkDownloadNamingRules = New NamingRule() {New NamingRule(TagCode.Album, " - "), New NamingRule(TagCode.AlbumArtist)}
            DownloadsArtworkFileNaming.Rules = artworkDownloadNamingRules

            FreeDbServer = appSettings.GetString("WebFreeDbServer")
            DownloadSaveTo = CType(appSettings.GetInteger("NavigatorDefaultDownloadCategory"), DownloadSaveTo)
            Dim moveToPath As FolderLocation = appSettings.GetFolderLocation("NavigatorLastDownloadMoveToDirectory")
            ' An empty move-to folder falls back to the Windows music folder, and Save then writes
            ' that fallback as the stored value.
            LastDownloadMoveToDirectory = If(moveToPath.IsEmpty, EnvironmentSettings.WindowsMusicFolder, moveToPath)
        End Sub

        Public Shared Sub Save(ByVal writer As XmlStreamWriter)
            writer.WriteValue("NetworkUseProxy", UseProxy)

            ' The address is written through ToString, so the next Load receives a value that
            ' already contains a scheme.
            If Proxy.Address IsNot Nothing Then writer.WriteValue("NetworkProxyAddress", Proxy.Address.ToString)

            If Proxy.Credentials IsNot Nothing Then
                Dim netCred As System.Net.NetworkCredential = CType(Proxy.Credentials, System.Net.NetworkCredential)
                writer.WriteValue("NetworkUsername", netCred.UserName)
                writer.WriteValue("NetworkPassword", netCred.Password)
            End If

            For i As Integer = 0 To CustomWebLinkCount
                writer.WriteValue("FormNowPlayingCustom" & (i + 1) & "LinkName", CustomWebLinkName(i))
                writer.WriteValue("FormNowPlayingCustom" & (i + 1) & "Link", CustomWebLink(i))
            Next
            writer.WriteValue("WebMaxSimultaneousDownloads", MaxSimultaneousDownloads)

            writer.WriteFolderLocation("WebDownloadsMusicFolderPath", DownloadsMusicFolderPath)
            writer.WriteValue("WebDownloadsMusicFilenameRules", DownloadsMusicFileNaming.Rules)

            writer.WriteFolderLocation("WebDownloadsArtworkFolderPath", DownloadsArtworkFolderPath)
            writer.WriteValue("WebDownloadsArtworkFilenameRules", DownloadsArtworkFileNaming.Rules)

            writer.WriteValue("WebFreeDbServer", FreeDbServer)

            writer.WriteValue("NavigatorDefaultDownloadCategory", CInt(DownloadSaveTo))
            writer.WriteFolderLocation("NavigatorLastDownloadMoveToDirectory", LastDownloadMoveToDirectory)
        End Sub

    End Class
End Class
End Namespace
