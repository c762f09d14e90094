''' <summary>
''' Holds the file-organisation options as shared state. LoadSettings fills this state from a
''' SettingsReader, and SaveSettings writes it back through an XmlSettingsWriter using matching key
''' names in the same order. The music, audiobook and video PlaylistRef instances share the
''' LoadFolderRules and SaveFolderRules helpers, which build their keys from the prefix "Default",
''' "AB" or "V". When a stored rule array is empty, LoadSettings puts a built-in array in its place,
''' so the naming rules are never empty after loading. OrdinalAttribute is a separate attribute that
''' carries one integer.
''' </summary>
Friend NotInheritable Class OrganisationSettings

    Public Shared ReadOnly MusicFolders As New PlaylistRef("Music")
    Public Shared ReadOnly AudiobooksFolders As New PlaylistRef("Audiobooks")
    Public Shared ReadOnly VideoFolders As New PlaylistRef("Video")
    Public Shared ScanOnStartup As Boolean
    Public Shared AddNewFilesToInbox As Boolean
    Public Shared ImportPlaylists As Boolean
    Public Shared ImportVideoFiles As Boolean
    Public Shared RestrictedTypes As List(Of String)
    Public Shared InPlaceNamingRules() As TagValue
    Public Shared AddManualOrganisedToLibrary As Boolean
    Public Shared SkipReorganiseMissingTags As Boolean
    Public Shared CleanupFolders As Boolean
    Public Shared MovePdfFiles As Boolean
    Public Shared FolderMappings As List(Of ItemPair)
    Public Shared LastCopyToDirectory As FolderPath

    ''' <summary>
    ''' Every field is overwritten here. FolderMappings and the rule arrays are only assigned by
    ''' this method, so it has to run before SaveSettings enumerates them.
    ''' </summary>
    Public Shared Sub LoadSettings(ByVal reader As SettingsReader)
        Dim lastCopyFolder As FolderPath = reader.zoh("NavigatorLastCopyToDirectory")
        ' If the stored path is empty, the user's music folder is used as the starting point for
        ' copies.
        LastCopyToDirectory = If(lastCopyFolder.IsEmpty(), AppEnvironment.MyMusicFolder, lastCopyFolder)
        ScanOnStartup = reader.zny("OrganisationScanOnStartup")
        AddNewFilesToInbox = reader.zny("OrganisationAddNewImportedFilesToInbox")
        LoadFolderRules(reader, MusicFolders, "Default")
        ' LoadFolderRules always gives alux a fresh array, so a Length of zero means neither
        ' folder nor filename rules were stored, and the built-in music pattern takes their place.
        If MusicFolders.alux.Length = 0 Then MusicFolders.alux = New TagValue() {New TagValue(MusicBee.Media.TagCode.DirectoryPath, "\"), New TagValue(MusicBee.Media.TagCode.Album, "\"), New TagValue(MusicBee.Media.TagCode.TrackTitle, " "), New TagValue(MusicBee.Media.TagCode.FileExtension)}
        LoadFolderRules(reader, AudiobooksFolders, "AB")
        If AudiobooksFolders.alux.Length = 0 Then AudiobooksFolders.alux = New TagValue() {New TagValue(MusicBee.Media.TagCode.Album, " - "), New TagValue(MusicBee.Media.TagCode.TrackNo, "\"), New TagValue(MusicBee.Media.TagCode.TrackTitle, " "), New TagValue(MusicBee.Media.TagCode.FileExtension)}
        LoadFolderRules(reader, VideoFolders, "V")
        If VideoFolders.alux.Length = 0 Then VideoFolders.alux = New TagValue() {New TagValue(MusicBee.Media.TagCode.Album, "\"), New TagValue(MusicBee.Media.TagCode.FileExtension)}
        InPlaceNamingRules = reader.zop("OrganisationInPlaceFilenameRules.NamingRule")
        ' The in-place rules get the same fallback to a fixed rule array when nothing is stored.
        If InPlaceNamingRules.Length = 0 Then InPlaceNamingRules = New TagValue() {New TagValue(MusicBee.Media.TagCode.TrackNo, " - "), New TagValue(MusicBee.Media.TagCode.FileExtension)}
        AddManualOrganisedToLibrary = reader.zny("OrganisationAddManualOrganisedToLibrary")
        ImportPlaylists = reader.zny("OrganisationImportPlaylists")
        ImportVideoFiles = reader.zny("OrganisationImportVideoFiles")
        RestrictedTypes = reader.zok("OrganisationRestrictTypes.string")
        SkipReorganiseMissingTags = reader.zny("OrganisationDontReorganiseTagsMissing")
        CleanupFolders = reader.zny("OrganisationCleanupFolders")
        ' When znu returns True for the key, the stored flag is used; otherwise MovePdfFiles
        ' copies CleanupFolders. For that reason CleanupFolders has to be read first.
        MovePdfFiles = If(reader.znu("OrganisationMovePdfFiles"), reader.zny("OrganisationMovePdfFiles"), CleanupFolders)
        ' A new list is built on every load, so loading twice does not add the same mappings
        ' twice.
        FolderMappings = New List(Of ItemPair)()
        For Each mappingNode As List(Of StringPair) In reader.znv("OrganisationBackup.FolderMapping")
            ' Both paths are looked up relative to the current mapping node and cast to
            ' FolderPath, giving one ItemPair per node.
            FolderMappings.Add(New ItemPair(CType(reader.znw("OrganisationBackup.FolderMapping.FromFolderPath", mappingNode), FolderPath), CType(reader.znw("OrganisationBackup.FolderMapping.ToFolderPath", mappingNode), FolderPath)))
        Next
    End Sub

    Public Shared Sub SaveSettings(ByVal writer As XmlSettingsWriter)
        writer.WriteOptionalValue("NavigatorLastCopyToDirectory", LastCopyToDirectory)
        writer.WriteElement("OrganisationScanOnStartup", ScanOnStartup)
        writer.WriteElement("OrganisationAddNewImportedFilesToInbox", AddNewFilesToInbox)
        SaveFolderRules(writer, MusicFolders, "Default")
        SaveFolderRules(writer, AudiobooksFolders, "AB")
        SaveFolderRules(writer, VideoFolders, "V")
        ' Cast to IList so the overload that writes a rule list is chosen; the reader reads the
        ' same list back through the NamingRule child key.
        writer.WriteElement("OrganisationInPlaceFilenameRules", CType(InPlaceNamingRules, IList(Of TagValue)))
        writer.WriteElement("OrganisationAddManualOrganisedToLibrary", AddManualOrganisedToLibrary)
        writer.WriteElement("OrganisationImportPlaylists", ImportPlaylists)
        writer.WriteElement("OrganisationImportVideoFiles", ImportVideoFiles)
        writer.WriteElement("OrganisationRestrictTypes", CType(RestrictedTypes, IList(Of String)))
        writer.WriteElement("OrganisationDontReorganiseTagsMissing", SkipReorganiseMissingTags)
        writer.WriteElement("OrganisationCleanupFolders", CleanupFolders)
        writer.WriteElement("OrganisationMovePdfFiles", MovePdfFiles)
        ' The nested names match the dotted keys that LoadSettings reads, such as
        ' OrganisationBackup.FolderMapping.FromFolderPath.
        writer.WriteStartElement("OrganisationBackup")
        For Each mapping As ItemPair In FolderMappings
            writer.WriteStartElement("FolderMapping")
            writer.WriteElement("FromFolderPath", CType(mapping.aitk, String))
            writer.WriteElement("ToFolderPath", CType(mapping.aitl, String))
            writer.WriteEndElement()
        Next
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Keys come from the prefix; for example, "AB" gives "OrganisationABFolder" and
    ''' "OrganisationUseABFolderRules". Folder rules and filename rules are joined into the single
    ''' alux array, with folder rules first.
    ''' </summary>
    Private Shared Sub LoadFolderRules(ByVal reader As SettingsReader, ByVal folder As PlaylistRef, ByVal prefix As String)
        folder.CurrentPlaylist = reader.zoh("Organisation" & prefix & "Folder")
        folder.alut = reader.zny("OrganisationUse" & prefix & "FolderRules")
        folder.IsLoaded = reader.zny("OrganisationUse" & prefix & "FilenameRules")
        Dim rules As New List(Of TagValue)()
        Dim folderRules As TagValue() = reader.zop("Organisation" & prefix & "FolderRules.NamingRule")
        If folderRules.Length > 0 Then
            ' The last folder rule must end with a backslash so the filename rules that follow
            ' start a new path segment; for example, a Value of " - " becomes " - \".
            If Not folderRules(folderRules.Length - 1).Value.EndsWith("\") Then folderRules(folderRules.Length - 1).Value += "\"
            rules.AddRange(folderRules)
        End If

        rules.AddRange(reader.zop("Organisation" & prefix & "FilenameRules.NamingRule"))
        folder.alux = rules.ToArray()
        Dim exceptions As New List(Of ItemBox)()
        ' Each exception node gives a query and its own naming-rule array, packed into one
        ' ItemBox. aluy is replaced as a whole rather than added to.
        For Each exceptionNode As List(Of StringPair) In reader.znv("Organisation" & prefix & "FilenameRuleExceptions")
            exceptions.Add(New ItemBox(reader.zoq("Organisation" & prefix & "FilenameRuleExceptions.Query", exceptionNode, False), reader.zop("Organisation" & prefix & "FilenameRuleExceptions.NamingRule", exceptionNode), False))
        Next
        folder.aluy = exceptions
    End Sub

    ''' <summary>
    ''' The merged alux array is written only under the FilenameRules key, so on the next load the
    ''' former folder rules come back through the FilenameRules read.
    ''' </summary>
    Private Shared Sub SaveFolderRules(ByVal writer As XmlSettingsWriter, ByVal folder As PlaylistRef, ByVal prefix As String)
        writer.WriteOptionalValue("Organisation" & prefix & "Folder", folder.CurrentPlaylist)
        writer.WriteElement("OrganisationUse" & prefix & "FolderRules", folder.alut)
        writer.WriteElement("OrganisationUse" & prefix & "FilenameRules", folder.IsLoaded)
        writer.WriteElement("Organisation" & prefix & "FilenameRules", CType(folder.alux, IList(Of TagValue)))
        ' Each exception becomes its own element holding Source and then Nodes, which matches the
        ' Query and NamingRule reads in LoadFolderRules.
        For Each ruleException As ItemBox In folder.aluy
            writer.WriteStartElement("Organisation" & prefix & "FilenameRuleExceptions")
            writer.WriteElement(Nothing, ruleException.Source)
            writer.WriteElement(Nothing, CType(ruleException.Nodes, IList(Of TagValue)))
            writer.WriteEndElement()
        Next
    End Sub

End Class

''' <summary>
''' It can be applied to any target, at most once per target, and derived members inherit it.
''' </summary>
<AttributeUsage(AttributeTargets.All, Inherited:=True, AllowMultiple:=False)>
Friend NotInheritable Class OrdinalAttribute
    Inherits Attribute

    Public Sub New(ByVal value As Integer)
        Ordinal = value
    End Sub

    ''' <summary>
    ''' Set only from the constructor argument; nothing else in this class reads or changes it.
    ''' </summary>
    Public Ordinal As Integer
End Class
