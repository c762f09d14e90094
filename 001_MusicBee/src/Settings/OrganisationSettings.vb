' Holds the library import and organisation preferences in shared fields, plus three
' FileNamingSettings instances for music, audiobooks and video. Load reads each naming set through
' LoadSettings with a key prefix ("Default", "AB" or "V") that is spliced into every key name,
' then fills in a built-in rule sequence wherever no rules came back. Save mirrors this through
' SaveSettings with the same prefixes. FileNamingSettings decides where organised files go: its
' own base folder if that path is rooted, otherwise a named folder under the library root. Backup
' folder mappings and the last copy-to folder are also round-tripped here.
Namespace Settings

    Friend Class OrganisationSettings

#Region " Import Settings "

        Public Shared ScanOnStartup As Boolean

        Public Shared AddNewImportedFilesToInbox As Boolean

        Public Shared ImportPlaylists As Boolean

        Public Shared ImportVideoFiles As Boolean

        Public Shared ExcludeFileTypes As List(Of String)

#End Region

#Region " File Naming Strategy "

        ''' <summary>
        ''' The constructor argument becomes DefaultFolderName. EffectiveFolderPath falls back to
        ''' that subfolder under the library root.
        ''' </summary>
        Public Shared MusicFileNaming As New FileNamingSettings("Music")

        Public Shared AudioBookFileNaming As New FileNamingSettings("Audiobooks")

        Public Shared VideoFileNaming As New FileNamingSettings("Video")

        Public Shared InPlaceFileNaming As Media.NamingRule()

        Public Shared AddManualOrganisedToLibrary As Boolean

        Public Shared DontReorganiseTagsMissing As Boolean

        Public Shared MoveNonMusicFiles As Boolean

#End Region

#Region " Backup/Replace Settings "

        Public Shared MappedBackupFolders As List(Of FolderMapping)

#End Region

#Region " Browse Directory "

        Public Shared LastCopyToDirectory As FolderLocation

#End Region

#Region " Save/Restore Settings "

        ''' <summary>
        ''' Reconstitute the settings to the class from the settings object.
        ''' </summary>
        Public Shared Sub Load(ByVal appSettings As ApplicationSettings)

            Dim storedFolderPath = appSettings.GetFolderLocation("NavigatorLastCopyToDirectory")
            ' An empty stored location is replaced with the Windows music folder rather than kept
            ' empty.
            LastCopyToDirectory = If(storedFolderPath.IsEmpty, EnvironmentSettings.WindowsMusicFolder, storedFolderPath)

            ScanOnStartup = appSettings.GetBoolean("OrganisationScanOnStartup")

            AddNewImportedFilesToInbox = appSettings.GetBoolean("OrganisationAddNewImportedFilesToInbox")

            LoadSettings(appSettings, MusicFileNaming, "Default")
            ' After LoadSettings, NamingRules holds the folder rules followed by the filename
            ' rules. An empty array means neither key had rules, so this default is applied: album
            ' artist and album each end in "\", then track number and title.
            If MusicFileNaming.NamingRules.Length = 0 Then
                MusicFileNaming.NamingRules = {
                    New Media.NamingRule(Media.TagCode.AlbumArtist, "\"),
                    New Media.NamingRule(Media.TagCode.Album, "\"),
                    New Media.NamingRule(Media.TagCode.TrackNo, " "),
                    New Media.NamingRule(Media.TagCode.Title)
                }
            End If

            LoadSettings(appSettings, AudioBookFileNaming, "AB")

            ' The audiobook default joins album and artist with " - " into one element ending in
            ' "\", then adds track number and title.
            If AudioBookFileNaming.NamingRules.Length = 0 Then
                AudioBookFileNaming.NamingRules = {
                    New Media.NamingRule(Media.TagCode.Album, " - "),
                    New Media.NamingRule(Media.TagCode.Artist, "\"),
                    New Media.NamingRule(Media.TagCode.TrackNo, " "),
                    New Media.NamingRule(Media.TagCode.Title)
                }
            End If

            LoadSettings(appSettings, VideoFileNaming, "V")

            If VideoFileNaming.NamingRules.Length = 0 Then
                VideoFileNaming.NamingRules = {
                    New Media.NamingRule(Media.TagCode.Album, "\"),
                    New Media.NamingRule(Media.TagCode.Title)
                }
            End If

            ' In-place naming reads its own key and gets no folder rules. Its default is artist,
            ' then " - ", then title.
            InPlaceFileNaming = appSettings.GetNamingRules("OrganisationInPlaceFilenameRules.NamingRule")

            If InPlaceFileNaming.Length = 0 Then
                InPlaceFileNaming = {
                    New Media.NamingRule(Media.TagCode.Artist, " - "),
                    New Media.NamingRule(Media.TagCode.Title)
                }
            End If

            AddManualOrganisedToLibrary = appSettings.GetBoolean("OrganisationAddManualOrganisedToLibrary")

            ImportPlaylists = appSettings.GetBoolean("OrganisationImportPlaylists")

            ImportVideoFiles = appSettings.GetBoolean("OrganisationImportVideoFiles")

            ExcludeFileTypes = appSettings.GetStringList("OrganisationRestrictTypes.string")

            DontReorganiseTagsMissing = appSettings.GetBoolean("OrganisationDontReorganiseTagsMissing")

            MoveNonMusicFiles = appSettings.GetBoolean("OrganisationCleanupFolders")

            ' Rebuilt on every Load. Each FolderMapping node adds one from/to pair, read relative
            ' to that node.
            MappedBackupFolders = New List(Of FolderMapping)
            For Each bkFolderNode In appSettings.GetFilteredGroup("OrganisationBackup.FolderMapping")
                MappedBackupFolders.Add(
                    New FolderMapping(
                        appSettings.GetString("OrganisationBackup.FolderMapping.FromFolderPath", bkFolderNode),
                        appSettings.GetString("OrganisationBackup.FolderMapping.ToFolderPath", bkFolderNode)))
            Next

        End Sub

        Public Shared Sub Save(ByVal writer As XmlStreamWriter)

            writer.WriteFolderLocation("NavigatorLastCopyToDirectory", LastCopyToDirectory)

            writer.WriteValue("OrganisationScanOnStartup", ScanOnStartup)
            writer.WriteValue("OrganisationAddNewImportedFilesToInbox", AddNewImportedFilesToInbox)

            SaveSettings(writer, MusicFileNaming, "Default")
            SaveSettings(writer, AudioBookFileNaming, "AB")
            SaveSettings(writer, VideoFileNaming, "V")

            writer.WriteValue("OrganisationInPlaceFilenameRules", InPlaceFileNaming)

            writer.WriteValue("OrganisationAddManualOrganisedToLibrary", AddManualOrganisedToLibrary)

            writer.WriteValue("OrganisationImportPlaylists", ImportPlaylists)
            writer.WriteValue("OrganisationImportVideoFiles", ImportVideoFiles)

            ' The cast gives the list a static type of IList(Of String), which fixes which
            ' WriteValue overload receives it.
            writer.WriteValue("OrganisationRestrictTypes", CType(ExcludeFileTypes, IList(Of String)))

            writer.WriteValue("OrganisationDontReorganiseTagsMissing", DontReorganiseTagsMissing)
            writer.WriteValue("OrganisationCleanupFolders", MoveNonMusicFiles)

            ' FolderMapping elements are nested under OrganisationBackup, matching the
            ' "OrganisationBackup.FolderMapping" group path that Load walks.
            writer.WriteStartElement("OrganisationBackup")
            For Each mappedFolder In MappedBackupFolders
                writer.WriteStartElement("FolderMapping")
                writer.WriteValue("FromFolderPath", CStr(mappedFolder.FromFolderPath))
                writer.WriteValue("ToFolderPath", CStr(mappedFolder.ToFolderPath))
                writer.WriteEndElement()
            Next
            writer.WriteEndElement()

        End Sub

        ''' <summary>
        ''' Builds key names by concatenation. For example, fieldName "AB" reads
        ''' "OrganisationABFolder", "OrganisationUseABFolderRules" and
        ''' "OrganisationABFilenameRules.NamingRule". The folder rules and filename rules are merged
        ''' into one NamingRules array, folder rules first.
        ''' </summary>
        Private Shared Sub LoadSettings(ByVal appSettings As ApplicationSettings, ByVal fileNaming As FileNamingSettings, ByVal fieldName As String)

            fileNaming.BaseFolderPath = appSettings.GetFolderLocation("Organisation" & fieldName & "Folder")

            fileNaming.UseFolderNaming = appSettings.GetBoolean("OrganisationUse" & fieldName & "FolderRules")
            fileNaming.UseFileNaming = appSettings.GetBoolean("OrganisationUse" & fieldName & "FilenameRules")

            Dim fileNamingRules As New List(Of Media.NamingRule)

            Dim folderRules = appSettings.GetNamingRules("Organisation" & fieldName & "FolderRules.NamingRule")
            If folderRules.Length > 0 Then
                ' Forces the last folder rule's text to end in "\", so the folder part is closed
                ' off before the filename rules are appended; for example, "Album" becomes
                ' "Album\". This edits the rule object that GetNamingRules returned, in place.
                If Not folderRules(folderRules.Length - 1).Text.EndsWith("\") Then
                    folderRules(folderRules.Length - 1).Text &= "\"
                End If
                fileNamingRules.AddRange(folderRules)
            End If

            ' Filename rules are appended whether or not folder rules exist, so an empty folder
            ' key leaves only these.
            fileNamingRules.AddRange(appSettings.GetNamingRules("Organisation" & fieldName & "FilenameRules.NamingRule"))

            fileNaming.NamingRules = fileNamingRules.ToArray()

            Dim nameExceptions As New List(Of Media.FileNamingException)
            ' Each exceptions group pairs a query with its own rule sequence, both read relative
            ' to that group's node.
            For Each filenameException In appSettings.GetFilteredGroup("Organisation" & fieldName & "FilenameRuleExceptions")
                nameExceptions.Add(
                    New Media.FileNamingException(
                        appSettings.GetQuery("Organisation" & fieldName & "FilenameRuleExceptions.Query", filenameException, False),
                        appSettings.GetNamingRules("Organisation" & fieldName & "FilenameRuleExceptions.NamingRule", filenameException),
                        False))
            Next
            ' Replaces the list as a whole, so exceptions from an earlier Load are discarded.
            fileNaming.NamingExceptions = nameExceptions

        End Sub

        ''' <summary>
        ''' Writes the merged NamingRules array under the FilenameRules key only. On the next Load,
        ''' the whole sequence, folder part included, comes back through the filename-rules path.
        ''' </summary>
        Private Shared Sub SaveSettings(ByVal writer As XmlStreamWriter, ByVal fileNaming As FileNamingSettings, ByVal fieldName As String)

            writer.WriteFolderLocation("Organisation" & fieldName & "Folder", fileNaming.BaseFolderPath)

            writer.WriteValue("OrganisationUse" & fieldName & "FolderRules", fileNaming.UseFolderNaming)
            writer.WriteValue("OrganisationUse" & fieldName & "FilenameRules", fileNaming.UseFileNaming)

            writer.WriteValue("Organisation" & fieldName & "FilenameRules", fileNaming.NamingRules)
            For Each filenameException As Media.FileNamingException In fileNaming.NamingExceptions
                writer.WriteStartElement("Organisation" & fieldName & "FilenameRuleExceptions")
                ' The query and rules are written with Nothing as their name, inside the
                ' exceptions element opened just above; each exception gets its own element.
                writer.WriteValue(Nothing, filenameException.Query)
                writer.WriteValue(Nothing, filenameException.Rules)
                writer.WriteEndElement()
            Next

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Naming configuration for one category of file. Enabled starts as True, while the other flags
    ''' start as False.
    ''' </summary>
    Friend Class FileNamingSettings
        Public Enabled As Boolean = True
        Public UseFolderNaming As Boolean
        Public UseFileNaming As Boolean
        Public FromRootFolderPath As FolderLocation
        Public BaseFolderPath As FolderLocation
        Public NamingRules As Media.NamingRule()
        Public NamingExceptions As List(Of Media.FileNamingException)
        Public DefaultFolderName As String
        Public Sub New()
        End Sub
        Public Sub New(ByVal folderName As String)
            Me.DefaultFolderName = folderName
        End Sub
        Public ReadOnly Property EffectiveFolderPath As FolderLocation
            Get
                Dim effectivePath As FolderLocation

                ' A non-empty rooted BaseFolderPath, such as "D:\Audio", is used as is. An empty
                ' or relative one, such as "Audio", is ignored, and the result is the library root
                ' combined with DefaultFolderName; for the audiobook instance, that is the root
                ' plus "Audiobooks".
                If Not BaseFolderPath.IsEmpty AndAlso BaseFolderPath.IsPathRooted() Then
                    effectivePath = BaseFolderPath
                Else
                    effectivePath = FolderLocation.BuildPath(Media.Library.RootFolderPath, DefaultFolderName)
                End If

                Return effectivePath
            End Get
        End Property
    End Class

End Namespace
