Imports System.Xml.Linq

Namespace Media

  ''' <summary>
  ''' Whether the tracks of an album have been played: none, all, or some of them.
  ''' </summary>
  Friend Enum AlbumPlayedStatus
    ''' <summary>
    ''' Given by Stats.AlbumPlayed when no track of the album is counted, for example for an unknown
    ''' album id.
    ''' </summary>
    Unknown
    NotPlayed
    Played
    ''' <summary>
    ''' Bracketed because Partial is a Visual Basic keyword.
    ''' </summary>
    [Partial]
  End Enum

  ''' <summary>
  ''' One person of a multi-valued artist or composer tag with the role they have. A value that
  ''' is not a plain artist starts with the role's code as a character.
  ''' </summary>
  Friend Structure PersonAndRole
    ''' <summary>
    ''' The name without its role's prefix character.
    ''' </summary>
    Public Name As String
    Public Role As ArtistRole

    Public Sub New(ByVal name As String, ByVal role As ArtistRole)
      Me.Name = name
      Me.Role = role
    End Sub

    Public Shared Function GetPersonAndRole(ByVal value As String) As PersonAndRole
      If Not String.IsNullOrEmpty(value) Then
        ' The first character's code is compared with the role values themselves, so a value that
        ' starts with the Guest role's character yields a Guest named by the rest of the text.
        Select Case AscW(value(0))
          Case ArtistRole.Guest, ArtistRole.Performer, ArtistRole.Remixer
            ' The role character is cut off the name.
            Return New PersonAndRole(value.Substring(1), CType(AscW(value(0)), ArtistRole))
        End Select
      End If
      ' Nothing becomes an empty plain artist. Any other value, including one starting with some
      ' other character, is kept whole as a plain artist.
      Return New PersonAndRole(If(value, ""), ArtistRole.Artist)
    End Function

    Public Overrides Function ToString() As String
      ' Inverse of GetPersonAndRole: the role character goes back in front, so a parsed
      ' non-Nothing value turns back into the same text.
      Return If(Role = ArtistRole.Artist, Name, ChrW(Role) & Name)
    End Function
  End Structure

  Partial Friend Class Library

    ''' <summary>
    ''' The settings kept with a library, in MusicBeeLibrarySettings.xml in its folder: how its
    ''' folders are monitored, where podcasts go, how files are organised, and the library's
    ''' version.
    ''' </summary>
    Friend NotInheritable Class Settings

      ''' <summary>
      ''' Load also opens this same file through ApplicationSettings to read the exception groups.
      ''' </summary>
      Public Const SettingsFilename As String = "MusicBeeLibrarySettings.xml"

      Private Sub New()
      End Sub

      ''' <summary>
      ''' Defaults for a library whose settings have no FolderMonitor element. Load reads values
      ''' over them.
      ''' </summary>
      Friend NotInheritable Class FolderMonitorSettings
        Public MonitoringEnabled As Boolean
        Public ContinuousMonitoring As Boolean
        Public CheckFileStatus As Boolean = True
        Public DetectDuplicates As Boolean
        Public IncludeVideoFiles As Boolean
        Public IgnoreSmallFiles As Boolean
        Public IgnoreSmallFileSize As Integer
        Public AutoSweep As Boolean
        ''' <summary>
        ''' Starts with an empty exception array rather than Nothing.
        ''' </summary>
        Public AutoSweepFileNaming As New FileNamingConvention() With {.Exceptions = {}}
        Public NewFileTarget As FileMonitorTarget = FileMonitorTarget.Library
        Public MonitoredFolders As New List(Of FolderLocation)
        Public MonitoredExcludeFolders As New List(Of FolderLocation)
      End Class

      ''' <summary>
      ''' RootFolderPath has no default here. Load sets it to the library's Podcasts folder.
      ''' </summary>
      Friend NotInheritable Class SubscriptionSettings
        Public RootFolderPath As FolderLocation
        Public NamingTemplate As String = ""
        Public KeepPolicy As SubscriptionKeepOption = SubscriptionKeepOption.AllEpisodes
        Public DownloadPolicy As SubscriptionDownloadPolicy = SubscriptionDownloadPolicy.DownloadMostRecent
        Public RefreshInterval As SubscriptionRefreshPeriod = SubscriptionRefreshPeriod.EveryDay
      End Class

      ''' <summary>
      ''' These shared values hold the settings of one library at a time: whichever Load read last,
      ''' as changed since.
      ''' </summary>
      Public Shared FolderMonitor As New FolderMonitorSettings()
      Public Shared Subscriptions As New SubscriptionSettings()
      Public Shared CopySourceFiles As Boolean
      Public Shared MoveNonMediaFiles As Boolean
      Public Shared AllowReorganiseTagsMissing As Boolean
      Public Shared ExportTagData As Boolean
      Public Shared CustomSortTagsUpgraded As Boolean
      Public Shared LastScannedFolders As New List(Of FolderLocation)

      ''' <summary>
      ''' Reads the settings of the library in the folder; a library without a settings file
      ''' (a new one) gets the defaults. The folder is created when it does not exist.
      ''' </summary>
      Public Shared Sub Load(ByVal path As FolderLocation)
        ' Does nothing when the folder exists. For a new library the folder is made here.
        IO.Directory.CreateDirectory(path.Location)
        ' Every shared value is reset before reading, so nothing from the previously loaded
        ' library survives, and keys missing from the file keep these defaults.
        FolderMonitor = New FolderMonitorSettings()
        Subscriptions = New SubscriptionSettings() With {.RootFolderPath = FolderLocation.BuildPath(path, "Podcasts")}
        CopySourceFiles = False
        MoveNonMediaFiles = False
        AllowReorganiseTagsMissing = False
        ExportTagData = False
        ' True for a new library. It is also the value used when the file lacks the element.
        CustomSortTagsUpgraded = True
        LastScannedFolders = New List(Of FolderLocation)
        Library.VersionNumber = LatestVersionNumber
        Library.KeepOrganised = False
        ' Starts as the folder being loaded. The file may name another.
        Library.OriginalPath = path
        ' Each category has at least its primary rule: rule 0 gives the category's folder.
        Library.Organisation = New LibraryOrganisation With {
          .MusicOrganisation = {DefaultRule(path, "Music")},
          .AudioBookOrganisation = {DefaultRule(path, "Audiobooks")},
          .VideoOrganisation = {DefaultRule(path, "Video")}}
        ' Playlists go in the Playlists sub-folder unless the file names another.
        Library.Playlists.RootFolderPath = FolderLocation.BuildPath(path, "Playlists")
        Dim file As String = IO.Path.Combine(path.Location, SettingsFilename)
        ' A new library starts with the default auto-playlists, which also makes its playlists folder.
        If Not IO.File.Exists(file) Then Library.Playlists.InitialiseAutoPlaylists() : Return
        Dim root As XElement = XDocument.Load(file).Root
        ' The same file is read again through ApplicationSettings, which GetExceptions needs for
        ' the exception groups.
        Dim appSettings As New Global.MusicBee.Settings.ApplicationSettings(file, True, Nothing)
        ' From here on, each value keeps its default when its element is missing or does not
        ' parse.
        Library.VersionNumber = GetInteger(root, "Version", LatestVersionNumber)
        Library.OriginalPath = New FolderLocation(GetText(root, "OriginalPath", path.Location))
        Library.KeepOrganised = GetBoolean(root, "KeepOrganised", False)
        CopySourceFiles = GetBoolean(root, "CopySourceFiles", False)
        MoveNonMediaFiles = GetBoolean(root, "MoveNonMediaFiles", False)
        AllowReorganiseTagsMissing = GetBoolean(root, "AllowReorganiseTagsMissing", False)
        ExportTagData = GetBoolean(root, "ExportTagData", False)
        CustomSortTagsUpgraded = GetBoolean(root, "CustomSortTagsUpgraded", True)
        LastScannedFolders = GetFolders(root, "LastScannedFolders")
        ' The default here is the Playlists folder set above.
        Library.Playlists.RootFolderPath = New FolderLocation(GetText(root, "PlaylistsFolder", CStr(Library.Playlists.RootFolderPath)))
        ' Enums are stored as their numbers and cast back.
        Library.Playlists.Format = CType(GetInteger(root, "PlaylistsFormat", PlaylistFormat.Mbp), PlaylistFormat)
        Library.Playlists.ExportFolderPath = New FolderLocation(GetText(root, "PlaylistsExportFolder", ""))
        Library.Playlists.ExportAsFormat = CType(GetInteger(root, "PlaylistsExportFormat", PlaylistFormat.M3u), PlaylistFormat)
        Library.Playlists.ExportRelativeFilePaths = GetBoolean(root, "PlaylistsExportRelativePaths", False)
        Library.Playlists.ExportUnixConvention = GetBoolean(root, "PlaylistsExportUnix", False)
        Library.Playlists.ExportBaseFilePathFrom = GetText(root, "PlaylistsExportBaseFrom", "")
        Library.Playlists.ExportBaseFilePathTo = GetText(root, "PlaylistsExportBaseTo", "")
        Dim monitor As XElement = root.Element("FolderMonitor")
        ' Without a FolderMonitor element, the fresh defaults from the reset stand.
        If monitor IsNot Nothing Then
          FolderMonitor.MonitoringEnabled = GetBoolean(monitor, "MonitoringEnabled", False)
          FolderMonitor.ContinuousMonitoring = GetBoolean(monitor, "ContinuousMonitoring", False)
          FolderMonitor.CheckFileStatus = GetBoolean(monitor, "CheckFileStatus", True)
          FolderMonitor.DetectDuplicates = GetBoolean(monitor, "DetectDuplicates", False)
          FolderMonitor.IncludeVideoFiles = GetBoolean(monitor, "IncludeVideoFiles", False)
          FolderMonitor.IgnoreSmallFiles = GetBoolean(monitor, "IgnoreSmallFiles", False)
          FolderMonitor.IgnoreSmallFileSize = GetInteger(monitor, "IgnoreSmallFileSize", 0)
          FolderMonitor.AutoSweep = GetBoolean(monitor, "AutoSweep", False)
          ' Rebuilt from its template text alone. Save writes the root folder and the exceptions
          ' to separate elements, so they are set separately here.
          FolderMonitor.AutoSweepFileNaming = New FileNamingConvention(GetText(monitor, "AutoSweepFileNaming", ""), True)
          FolderMonitor.AutoSweepFileNaming.RootFolderPath = New FolderLocation(GetText(monitor, "AutoSweepFolder", ""))
          ' Index 0, because the file has a single group of auto-sweep exceptions.
          FolderMonitor.AutoSweepFileNaming.Exceptions = GetExceptions(appSettings, "FolderMonitor.AutoSweepExceptions", 0)
          FolderMonitor.NewFileTarget = CType(GetInteger(monitor, "NewFileTarget", FileMonitorTarget.Library), FileMonitorTarget)
          FolderMonitor.MonitoredFolders = GetFolders(monitor, "MonitoredFolders")
          FolderMonitor.MonitoredExcludeFolders = GetFolders(monitor, "MonitoredExcludeFolders")
        End If
        Dim podcasts As XElement = root.Element("Subscriptions")
        If podcasts IsNot Nothing Then
          ' Defaults to the library's Podcasts folder set by the reset.
          Subscriptions.RootFolderPath = New FolderLocation(GetText(podcasts, "RootFolderPath", CStr(Subscriptions.RootFolderPath)))
          Subscriptions.NamingTemplate = GetText(podcasts, "NamingTemplate", "")
          Subscriptions.KeepPolicy = CType(GetInteger(podcasts, "KeepPolicy", 0), SubscriptionKeepOption)
          Subscriptions.DownloadPolicy = CType(GetInteger(podcasts, "DownloadPolicy", 0), SubscriptionDownloadPolicy)
          Subscriptions.RefreshInterval = CType(GetInteger(podcasts, "RefreshInterval", SubscriptionRefreshPeriod.EveryDay), SubscriptionRefreshPeriod)
        End If
        Dim organisation As XElement = root.Element("Organisation")
        If organisation IsNot Nothing Then
          ' Each category passes in its default rule array, which is kept when the file lists no
          ' Rule for it.
          Library.Organisation.MusicOrganisation = GetOrganisation(organisation, appSettings, "Music", Library.Organisation.MusicOrganisation)
          Library.Organisation.AudioBookOrganisation = GetOrganisation(organisation, appSettings, "AudioBook", Library.Organisation.AudioBookOrganisation)
          Library.Organisation.VideoOrganisation = GetOrganisation(organisation, appSettings, "Video", Library.Organisation.VideoOrganisation)
        End If
      End Sub

      ''' <summary>
      ''' Writes the settings to the library's folder (the open library's when none is given).
      ''' </summary>
      Public Shared Sub Save(Optional ByVal folder As FolderLocation = Nothing)
        ' The element names here must match those Load reads. Booleans are written as true or
        ' false, which Boolean.TryParse reads back.
        Dim root As New XElement("LibrarySettings",
          New XElement("Version", Library.VersionNumber),
          New XElement("OriginalPath", CStr(Library.OriginalPath)),
          New XElement("KeepOrganised", Library.KeepOrganised),
          New XElement("CopySourceFiles", CopySourceFiles),
          New XElement("MoveNonMediaFiles", MoveNonMediaFiles),
          New XElement("AllowReorganiseTagsMissing", AllowReorganiseTagsMissing),
          New XElement("ExportTagData", ExportTagData),
          New XElement("CustomSortTagsUpgraded", CustomSortTagsUpgraded),
          New XElement("PlaylistsFolder", CStr(Library.Playlists.RootFolderPath)),
          New XElement("PlaylistsFormat", CInt(Library.Playlists.Format)),
          New XElement("PlaylistsExportFolder", If(CStr(Library.Playlists.ExportFolderPath), "")),
          New XElement("PlaylistsExportFormat", CInt(Library.Playlists.ExportAsFormat)),
          New XElement("PlaylistsExportRelativePaths", Library.Playlists.ExportRelativeFilePaths),
          New XElement("PlaylistsExportUnix", Library.Playlists.ExportUnixConvention),
          New XElement("PlaylistsExportBaseFrom", Library.Playlists.ExportBaseFilePathFrom),
          New XElement("PlaylistsExportBaseTo", Library.Playlists.ExportBaseFilePathTo),
          FoldersElement("LastScannedFolders", LastScannedFolders),
          New XElement("FolderMonitor",
            New XElement("MonitoringEnabled", FolderMonitor.MonitoringEnabled),
            New XElement("ContinuousMonitoring", FolderMonitor.ContinuousMonitoring),
            New XElement("CheckFileStatus", FolderMonitor.CheckFileStatus),
            New XElement("DetectDuplicates", FolderMonitor.DetectDuplicates),
            New XElement("IncludeVideoFiles", FolderMonitor.IncludeVideoFiles),
            New XElement("IgnoreSmallFiles", FolderMonitor.IgnoreSmallFiles),
            New XElement("IgnoreSmallFileSize", FolderMonitor.IgnoreSmallFileSize),
            New XElement("AutoSweep", FolderMonitor.AutoSweep),
            New XElement("AutoSweepFileNaming", FolderMonitor.AutoSweepFileNaming.ToString()),
            New XElement("AutoSweepFolder", If(CStr(FolderMonitor.AutoSweepFileNaming.RootFolderPath), "")),
            ExceptionsElement("AutoSweepExceptions", FolderMonitor.AutoSweepFileNaming.Exceptions),
            New XElement("NewFileTarget", CInt(FolderMonitor.NewFileTarget)),
            FoldersElement("MonitoredFolders", FolderMonitor.MonitoredFolders),
            FoldersElement("MonitoredExcludeFolders", FolderMonitor.MonitoredExcludeFolders)),
          New XElement("Subscriptions",
            New XElement("RootFolderPath", CStr(Subscriptions.RootFolderPath)),
            New XElement("NamingTemplate", Subscriptions.NamingTemplate),
            New XElement("KeepPolicy", CInt(Subscriptions.KeepPolicy)),
            New XElement("DownloadPolicy", CInt(Subscriptions.DownloadPolicy)),
            New XElement("RefreshInterval", CInt(Subscriptions.RefreshInterval))),
          New XElement("Organisation",
            OrganisationElement("Music", Library.Organisation.MusicOrganisation),
            OrganisationElement("AudioBook", Library.Organisation.AudioBookOrganisation),
            OrganisationElement("Video", Library.Organisation.VideoOrganisation)))
        ' With no folder given, the location is empty, so the file goes to the open library's root
        ' folder.
        root.Save(IO.Path.Combine(If(folder.IsEmpty, Library.RootFolderPath, folder).Location, SettingsFilename))
      End Sub

      ''' <summary>
      ''' Writes the settings of a new library, its defaults with the choices it was created with,
      ''' to its own folder; an open library's settings stay as they are (saved, and read back after).
      ''' </summary>
      Public Shared Sub Save(ByVal config As LibraryConfigurationParameters)
        ' Remembered so the open library's settings can be restored at the end.
        Dim openFolder As FolderLocation = Library.RootFolderPath
        ' The open library's current settings are saved first, because Load below overwrites every
        ' shared value.
        If Not openFolder.IsEmpty Then Save()
        ' Load resets everything to defaults and creates the new folder. A settings file already
        ' there is read over the defaults.
        Load(config.LibraryPath)
        If config.ScanFolderPaths IsNot Nothing Then LastScannedFolders = New List(Of FolderLocation)(config.ScanFolderPaths)
        FolderMonitor.CheckFileStatus = config.CheckFileStatus
        ' A size of 500 turns IgnoreSmallFiles on with a limit of 500. A size of 0 turns it off.
        FolderMonitor.IgnoreSmallFiles = config.IgnoreFileSize > 0
        FolderMonitor.IgnoreSmallFileSize = config.IgnoreFileSize
        FolderMonitor.MonitoringEnabled = config.MonitorFolders
        FolderMonitor.ContinuousMonitoring = config.MonitorScanContinuously
        ' Scanned folders become monitored folders only when monitoring was chosen.
        If config.MonitorFolders AndAlso config.ScanFolderPaths IsNot Nothing Then FolderMonitor.MonitoredFolders = New List(Of FolderLocation)(config.ScanFolderPaths)
        ' Written to the new library's own folder, not the open one.
        Save(config.LibraryPath)
        ' With no library open, the shared values stay those of the new library.
        If Not openFolder.IsEmpty Then Load(openFolder)
      End Sub

      ''' <summary>
      ''' After the library moved, the folders inside it move along.
      ''' </summary>
      Public Shared Sub UpdatePathDependentSettings(ByVal fromPath As FolderLocation, ByVal toPath As FolderLocation)
        ' With fromPath D:\Lib and toPath E:\Music\Lib, D:\Lib\Podcasts becomes
        ' E:\Music\Lib\Podcasts. Trailing separators are trimmed from both paths first, so D:\Lib\
        ' rebases the same way. Folders neither inside nor equal to fromPath are returned
        ' unchanged.
        Dim rebase As Func(Of FolderLocation, FolderLocation) = Function(folder) If(folder.IsChildOf(fromPath) OrElse folder = fromPath, New FolderLocation(CStr(toPath).TrimEnd("\"c, "/"c) & CStr(folder).Substring(CStr(fromPath).TrimEnd("\"c, "/"c).Length)), folder)
        Subscriptions.RootFolderPath = rebase(Subscriptions.RootFolderPath)
        Library.Playlists.RootFolderPath = rebase(Library.Playlists.RootFolderPath)
        ' Index loops write each rebased folder back in place.
        For i As Integer = 0 To FolderMonitor.MonitoredFolders.Count - 1
          FolderMonitor.MonitoredFolders(i) = rebase(FolderMonitor.MonitoredFolders(i))
        Next
        For i As Integer = 0 To LastScannedFolders.Count - 1
          LastScannedFolders(i) = rebase(LastScannedFolders(i))
        Next
        ' The rules of all three categories are changed in place through their objects.
        For Each rule As FileOrganisation In Library.Organisation.MusicOrganisation.Concat(Library.Organisation.AudioBookOrganisation).Concat(Library.Organisation.VideoOrganisation)
          rule.FromRootFolderPath = rebase(rule.FromRootFolderPath)
          rule.FileNaming.RootFolderPath = rebase(rule.FileNaming.RootFolderPath)
        Next
      End Sub

      Private Shared Function GetText(ByVal parent As XElement, ByVal name As String, ByVal defaultValue As String) As String
        Dim element As XElement = parent.Element(name)
        ' An element that exists but is empty gives "", not the default.
        Return If(element Is Nothing, defaultValue, element.Value)
      End Function

      Private Shared Function GetBoolean(ByVal parent As XElement, ByVal name As String, ByVal defaultValue As Boolean) As Boolean
        Dim value As Boolean
        ' GetText's Nothing default makes a missing element fail the parse, so the default is
        ' returned.
        Return If(Boolean.TryParse(GetText(parent, name, Nothing), value), value, defaultValue)
      End Function

      Private Shared Function GetInteger(ByVal parent As XElement, ByVal name As String, ByVal defaultValue As Integer) As Integer
        Dim value As Integer
        ' The same for numbers: a missing or non-numeric value gives the default.
        Return If(Integer.TryParse(GetText(parent, name, Nothing), value), value, defaultValue)
      End Function

      Private Shared Function GetFolders(ByVal parent As XElement, ByVal name As String) As List(Of FolderLocation)
        Dim folders As New List(Of FolderLocation)
        Dim element As XElement = parent.Element(name)
        If element IsNot Nothing Then
          ' Each Folder child is read in order. Without the element the list is empty.
          For Each folder As XElement In element.Elements("Folder")
            folders.Add(New FolderLocation(folder.Value))
          Next
        End If
        Return folders
      End Function

      Private Shared Function FoldersElement(ByVal name As String, ByVal folders As List(Of FolderLocation)) As XElement
        ' Mirror of GetFolders: one Folder child per folder, in list order.
        Dim element As New XElement(name)
        For Each folder As FolderLocation In folders
          element.Add(New XElement("Folder", CStr(folder)))
        Next
        Return element
      End Function

      Private Shared Function OrganisationElement(ByVal name As String, ByVal rules As FileOrganisation()) As XElement
        Dim element As New XElement(name)
        ' Nothing writes an empty element, which GetOrganisation reads back as no rules, so the
        ' defaults apply.
        For Each rule As FileOrganisation In If(rules, New FileOrganisation() {})
          ' The Exceptions element is added after the Rule as its sibling, so the n-th Exceptions
          ' group pairs with the n-th Rule when GetOrganisation reads them back by index.
          element.Add(New XElement("Rule",
            New XAttribute("Enabled", rule.Enabled),
            New XAttribute("From", CStr(rule.FromRootFolderPath)),
            New XAttribute("Root", If(CStr(rule.FileNaming.RootFolderPath), "")),
            New XAttribute("Template", rule.FileNaming.ToString())),
            ExceptionsElement("Exceptions", rule.FileNaming.Exceptions))
        Next
        Return element
      End Function

      ''' <summary>
      ''' A naming's exceptions, each its Template and its Query as the program's settings file
      ''' writes them. A rule's exceptions follow its element: under the Rule's attributes the
      ''' settings reader would not find them.
      ''' </summary>
      Private Shared Function ExceptionsElement(ByVal name As String, ByVal exceptions As FileNamingException()) As XElement
        ' Written through XmlStreamWriter into memory, in the layout the settings reader expects,
        ' then parsed back into an XElement so it can sit in the tree.
        Dim data As New IO.MemoryStream()
        Using writer As New XmlStreamWriter(data)
          writer.WriteStartElement(name)
          ' Nothing counts as no exceptions and gives an empty element.
          For Each exception As FileNamingException In If(exceptions, {})
            writer.WriteStartElement("Exception")
            writer.WriteValue("Template", exception.ToString())
            writer.WriteValue(Nothing, exception.Query)
            writer.WriteEndElement()
          Next
          writer.WriteEndElement()
        End Using
        ' The bytes are taken after the Using block has finished the writer.
        Return XElement.Parse(Text.Encoding.UTF8.GetString(data.ToArray()))
      End Function

      ''' <summary>
      ''' The exceptions in the index-th element of the key; none where the file has no such element.
      ''' </summary>
      Private Shared Function GetExceptions(ByVal appSettings As Global.MusicBee.Settings.ApplicationSettings, ByVal key As String, ByVal index As Integer) As FileNamingException()
        ' One group per element of that key, in file order.
        Dim groups As List(Of List(Of XmlField)) = appSettings.GetFilteredGroup(key)
        ' An index past the last group gives no exceptions.
        If index >= groups.Count Then Return {}
        ' Each Exception child gives a query and a template. Only the template's rules are kept in
        ' the FileNamingException.
        Return appSettings.GetFilteredGroup(key & ".Exception", groups(index)).Select(Function(group) New FileNamingException(appSettings.GetQuery(key & ".Exception.Query", group, False), New FileNamingConvention(appSettings.GetString(key & ".Exception.Template", group), True).Rules, True)).ToArray()
      End Function

      ''' <summary>
      ''' The primary rule of a new library: files of the category stay where they are (the
      ''' rule is off), it covers the library's drive and its folder is the one of that name in
      ''' the library folder.
      ''' </summary>
      Private Shared Function DefaultRule(ByVal libraryPath As FolderLocation, ByVal folderName As String) As FileOrganisation
        Dim naming As New FileNamingConvention()
        ' For D:\Lib and Music, the naming root is the Music folder inside D:\Lib.
        naming.RootFolderPath = FolderLocation.BuildPath(libraryPath, folderName)
        ' FromRootFolderPath is built from libraryPath.RootFolderPath, the library's drive root.
        Return New FileOrganisation With {.Enabled = False, .FromRootFolderPath = New FolderLocation(libraryPath.RootFolderPath), .FileNaming = naming}
      End Function

      Private Shared Function GetOrganisation(ByVal parent As XElement, ByVal appSettings As Global.MusicBee.Settings.ApplicationSettings, ByVal name As String, ByVal defaultRules As FileOrganisation()) As FileOrganisation()
        ' Rules are kept in file order. rules.Count at each step is the index of that rule's
        ' exceptions group.
        Dim rules As New List(Of FileOrganisation)
        Dim element As XElement = parent.Element(name)
        If element IsNot Nothing Then
          For Each rule As XElement In element.Elements("Rule")
            Dim naming As New FileNamingConvention(CStr(rule.Attribute("Template")), True)
            naming.RootFolderPath = New FolderLocation(CStr(rule.Attribute("Root")))
            ' The third Rule of Music reads the third Organisation.Music.Exceptions group.
            naming.Exceptions = GetExceptions(appSettings, "Organisation." & name & ".Exceptions", rules.Count)
            rules.Add(New FileOrganisation With {.Enabled = CBool(rule.Attribute("Enabled")), .FromRootFolderPath = New FolderLocation(CStr(rule.Attribute("From"))), .FileNaming = naming})
          Next
        End If
        ' With no Rule element, or no element for the category at all, the defaults are kept, so
        ' each category has at least one rule.
        Return If(rules.Count = 0, defaultRules, rules.ToArray())
      End Function
    End Class

    ''' <summary>
    ''' Figures over the whole library, per album (by its unique id) and per artist, worked out
    ''' from the library's files when first asked for after a change.
    ''' </summary>
    Friend NotInheritable Class Stats

      ''' <summary>
      ''' Running totals for one album while Refresh walks the files.
      ''' </summary>
      Private Class AlbumFigures
        Public TrackCount As Integer
        Public Duration As Long
        ''' <summary>
        ''' DateAdded starts at MaxValue so that any real date is earlier. DateLastPlayed starts at
        ''' MinValue for the opposite reason.
        ''' </summary>
        Public DateAdded As Date = Date.MaxValue
        Public DateLastPlayed As Date = Date.MinValue
        Public RatingTotal As Integer
        Public RatedCount As Integer
        Public PlayedCount As Integer
        ''' <summary>
        ''' The largest track count tag seen on any of the album's tracks.
        ''' </summary>
        Public TrackTotal As Integer
      End Class

      Private Sub New()
      End Sub

      ''' <summary>
      ''' Set when files change, so the figures are worked out again.
      ''' </summary>
      Public Shared IsDirty As Boolean = True
      ''' <summary>
      ''' Held while rebuilding, so two callers never rebuild at the same time.
      ''' </summary>
      Private Shared ReadOnly figuresLock As New Object()
      ''' <summary>
      ''' Refresh replaces this dictionary rather than changing it.
      ''' </summary>
      Private Shared albums As New Dictionary(Of Long, AlbumFigures)
      ''' <summary>
      ''' Case is ignored, so ABBA and Abba count together.
      ''' </summary>
      Private Shared artists As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

      Private Shared Sub Refresh()
        SyncLock figuresLock
          ' Checked inside the lock, so a caller that waited finds the figures already built and
          ' returns.
          If Not IsDirty Then Return
          ' Built into new dictionaries and swapped in at the end, so the published ones are never
          ' half filled.
          Dim newAlbums As New Dictionary(Of Long, AlbumFigures)
          Dim newArtists As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
          For Each file As MediaFile In FileManager.GetLibraryFiles(MediaCategory.Music, True)
            Dim artist As String = file(TagCode.Artist)
            Dim count As Integer = 0
            ' A missing artist leaves count at 0, so the artist's first track sets 1.
            newArtists.TryGetValue(artist, count)
            newArtists(artist) = count + 1
            ' Files without an album count for their artist only.
            If Not file.AlbumHasValue Then Continue For
            Dim figures As AlbumFigures = Nothing
            If Not newAlbums.TryGetValue(file.AlbumUniqueId, figures) Then
              figures = New AlbumFigures()
              newAlbums(file.AlbumUniqueId) = figures
            End If
            figures.TrackCount += 1
            figures.Duration += file.DurationAdjusted.MilliSeconds
            ' Keeps the earliest date added and the latest play over the album.
            If file.DateAdded < figures.DateAdded Then figures.DateAdded = file.DateAdded
            If file.DateLastPlayed > figures.DateLastPlayed Then figures.DateLastPlayed = file.DateLastPlayed
            ' A negative rating means unrated and is left out of the mean.
            If file.Rating >= 0 Then
              figures.RatingTotal += file.Rating
              figures.RatedCount += 1
            End If
            ' A track counts as played once its play count is above 0.
            If file.PlayCount > 0 Then figures.PlayedCount += 1
            Dim trackTotal As Integer
            If Integer.TryParse(file(TagCode.TrackCount), trackTotal) AndAlso trackTotal > figures.TrackTotal Then figures.TrackTotal = trackTotal
          Next
          albums = newAlbums
          artists = newArtists
          ' Cleared only after the swap, so a failure during the walk leaves the old figures in
          ' place and the flag still set.
          IsDirty = False
        End SyncLock
      End Sub

      Private Shared Function GetAlbum(ByVal albumId As Long) As AlbumFigures
        Refresh()
        Dim figures As AlbumFigures = Nothing
        ' An unknown album gets fresh zero figures instead of Nothing.
        Return If(albums.TryGetValue(albumId, figures), figures, New AlbumFigures())
      End Function

      Public Shared Function AlbumTrackCount(ByVal albumId As Long) As Integer
        Return GetAlbum(albumId).TrackCount
      End Function

      Public Shared Function AlbumDuration(ByVal albumId As Long) As Duration
        Return New Duration(GetAlbum(albumId).Duration)
      End Function

      Public Shared Function AlbumDateAdded(ByVal albumId As Long) As Date
        Dim value As Date = GetAlbum(albumId).DateAdded
        ' An untouched MaxValue, from an album with no tracks, is reported as MinValue, the same
        ' no-date value DateLastPlayed starts from.
        Return If(value = Date.MaxValue, Date.MinValue, value)
      End Function

      Public Shared Function AlbumDateLastPlayed(ByVal albumId As Long) As Date
        Return GetAlbum(albumId).DateLastPlayed
      End Function

      ''' <summary>
      ''' The mean rating of the album's rated tracks, -1 when none is rated.
      ''' </summary>
      Public Shared Function AlbumRating(ByVal albumId As Long) As Integer
        Dim figures As AlbumFigures = GetAlbum(albumId)
        ' Ratings of 60, 80 and 90 give 230 / 3 = 76.67, rounded to 77. Math.Round takes halves to
        ' the even number, so 70.5 gives 70.
        Return If(figures.RatedCount = 0, -1, CInt(Math.Round(figures.RatingTotal / figures.RatedCount)))
      End Function

      Public Shared Function AlbumPlayed(ByVal albumId As Long) As AlbumPlayedStatus
        Dim figures As AlbumFigures = GetAlbum(albumId)
        ' TrackCount is 0 for an unknown album too.
        If figures.TrackCount = 0 Then Return AlbumPlayedStatus.Unknown
        If figures.PlayedCount = 0 Then Return AlbumPlayedStatus.NotPlayed
        Return If(figures.PlayedCount = figures.TrackCount, AlbumPlayedStatus.Played, AlbumPlayedStatus.Partial)
      End Function

      ''' <summary>
      ''' The share of the album's tracks (by its track count tag) in the library, in percent.
      ''' </summary>
      Public Shared Function AlbumComplete(ByVal albumId As Long) As Integer
        Dim figures As AlbumFigures = GetAlbum(albumId)
        ' An album with no track count tag counts as complete.
        If figures.TrackTotal = 0 Then Return 100
        ' 7 of 12 tracks gives 700 \ 12 = 58. More tracks than the tag's total is capped at 100.
        Return Math.Min(100, figures.TrackCount * 100 \ figures.TrackTotal)
      End Function

      Public Shared Function ArtistTrackCount(ByVal artist As String) As Integer
        Refresh()
        Dim count As Integer = 0
        ' Nothing is looked up as "".
        artists.TryGetValue(If(artist, ""), count)
        Return count
      End Function

      Public Shared Sub ResetCounters()
        ' Only marks the figures stale. The next read rebuilds them.
        IsDirty = True
      End Sub

      Public Shared Sub SynchroniseCounters()
        IsDirty = True
        ' Rebuilds at once rather than on the next read.
        Refresh()
      End Sub

      Public Shared Sub ResetAlbumRatings()
        ' Sets the same flag, so album ratings are rebuilt with everything else on the next read.
        IsDirty = True
      End Sub

    End Class

  End Class

End Namespace
