Imports System.IO
Imports Xunit
Imports MusicBee.Media
Imports MusicBee.Settings
Imports NativeIO = MusicBee.Win32.NativeIO

''' <summary>
''' Paths between the player and the system: what comes in from the system (a playlist file's
''' entries, a language file) is taken into the program's path form, and what goes out (an outside
''' tool's arguments, the folder for the file manager) in the system's.
''' </summary>
<Collection("Library")>
Public Class PathsTests

    Private Shared ReadOnly root As String = Path.Combine(Path.GetTempPath(), "PathsTests")

    ''' <summary>An empty folder of the test's own under root.</summary>
    Private Shared Function NewFolder(name As String) As String
        Dim folder As String = Path.Combine(root, name)
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>A library in libraryFolder of the tracks Alpha and Beta in musicFolder, imported as Scan Folders does.</summary>
    Private Shared Sub OpenLibrary(libraryFolder As String, musicFolder As String)
        DialogsTests.LoadSupportedFiles()
        For Each title As String In {"Alpha", "Beta"}
            Dim song As New MediaFile(New Url(DialogsTests.WriteWav(musicFolder, title)))
            song(TagCode.Title) = title
            Media.File.SaveFile(song, Nothing)
        Next
        Library.OpenLibrary(New FolderLocation(NativeIO.FromSystemPath(libraryFolder)))
        Library.Import.ImportFiles(Library.Import.GetAssessment(New List(Of FolderLocation) From {New FolderLocation(NativeIO.FromSystemPath(musicFolder))}, False, False, False, Nothing, False, Nothing))
    End Sub

    ''' <summary>Waits up to five seconds for a file that another process writes.</summary>
    Private Shared Function ReadWhenWritten(file As String) As String()
        For i As Integer = 1 To 50
            If IO.File.Exists(file) AndAlso IO.File.ReadAllText(file).EndsWith(vbLf) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return IO.File.ReadAllLines(file)
    End Function

    ''' <summary>Writes a shell script that writes its arguments, one a line, to output.</summary>
    Private Shared Sub WriteScript(script As String, output As String)
        IO.File.WriteAllText(script, "#!/bin/sh" & vbLf & "printf '%s\n' ""$@"" > '" & output & "'" & vbLf)
        Process.Start("chmod", "+x " & script).WaitForExit()
    End Sub

    ''' <summary>
    ''' Importing an .m3u whose entries are full system paths (as a playlist written on this system
    ''' has them) keeps its tracks in the file's order, a missing one as a dead entry.
    ''' </summary>
    <Fact>
    Public Sub APlaylistOfSystemPathsIsImportedWithItsTracks()
        Dim musicFolder As String = NewFolder("music")
        OpenLibrary(NewFolder("library"), musicFolder)
        Dim listFolder As String = NewFolder("lists")
        IO.File.WriteAllLines(Path.Combine(listFolder, "Mix.m3u"), {"#EXTM3U", Path.Combine(musicFolder, "Beta.wav"), Path.Combine(musicFolder, "Gone.wav"), Path.Combine(musicFolder, "Alpha.wav")})
        Library.Import.ImportFiles(Library.Import.GetAssessment(New List(Of FolderLocation) From {New FolderLocation(NativeIO.FromSystemPath(listFolder))}, True, False, False, Nothing, False, Nothing))
        Dim mix As PlaylistInfo = Library.Playlists.GetPlaylists().Single(Function(playlist) playlist.Name = "Mix")
        Dim files As List(Of MediaFile) = mix.GetFiles(SortOrder.None)
        Assert.Equal({"Beta", "Gone", "Alpha"}, files.Select(Function(file) file.Url.FilenameWithoutExtension))
        Assert.Equal({True, False, True}, files.Select(Function(file) file.IsInMusicLibrary))
    End Sub

    ''' <summary>
    ''' Send To an external tool whose parameters take all the files ("&lt;urls&gt;") starts the
    ''' tool once with the system paths of the selected files.
    ''' </summary>
    <Fact>
    Public Sub AnExternalToolGetsTheSystemPathsOfTheSelectedFiles()
        Dim folder As String = NewFolder("tool")
        Dim tool As String = Path.Combine(folder, "tool.sh")
        Dim output As String = Path.Combine(folder, "arguments.txt")
        Dim songs As String() = {DialogsTests.WriteWav(folder, "one"), DialogsTests.WriteWav(folder, "two")}
        WriteScript(tool, output)
        Dim location As Url = EnvironmentConfiguration.ExternalTools.ToolLocation(0)
        Dim parameters As String = EnvironmentConfiguration.ExternalTools.ToolParameters(0)
        Try
            EnvironmentConfiguration.ExternalTools.ToolLocation(0) = New Url(NativeIO.FromSystemPath(tool))
            EnvironmentConfiguration.ExternalTools.ToolParameters(0) = """<urls>"""
            MusicBeeApplication.Commands.Invoke(ApplicationCommand.SendToExternalTool1, Nothing, songs.Select(Function(song) New MediaFile(New Url(NativeIO.FromSystemPath(song)))).ToList())
            Assert.Equal(songs, ReadWhenWritten(output))
        Finally
            EnvironmentConfiguration.ExternalTools.ToolLocation(0) = location
            EnvironmentConfiguration.ExternalTools.ToolParameters(0) = parameters
        End Try
    End Sub

    ''' <summary>
    ''' Add to Playlist > External Playlist... writes the selected files as system paths, which the
    ''' programs here can open.
    ''' </summary>
    <Fact>
    Public Sub AnExportedPlaylistHoldsTheSystemPathsOfItsFiles()
        Dim folder As String = NewFolder("export")
        Dim songs As String() = {DialogsTests.WriteWav(folder, "one"), DialogsTests.WriteWav(folder, "two")}
        Dim playlist As New PlaylistInfo(New Url(NativeIO.FromSystemPath(Path.Combine(folder, "Mix.m3u"))), PlaylistFormat.M3u, True)
        playlist.Save(songs.Select(Function(song) New MediaFile(New Url(NativeIO.FromSystemPath(song)))).ToList())
        Assert.Equal(songs, IO.File.ReadAllLines(Path.Combine(folder, "Mix.m3u")))
    End Sub

    ''' <summary>
    ''' Locate in Windows Explorer hands the folder of the file to the desktop's opener (the
    ''' shell stand-in runs xdg-open, here a script earlier on the PATH).
    ''' </summary>
    <Fact>
    Public Sub LocateInTheFileManagerOpensTheFilesFolder()
        Dim folder As String = NewFolder("locate")
        Dim output As String = Path.Combine(folder, "opened.txt")
        WriteScript(Path.Combine(Directory.CreateDirectory(Path.Combine(folder, "bin")).FullName, "xdg-open"), output)
        Dim song As String = DialogsTests.WriteWav(folder, "song")
        Dim searchPath As String = Environment.GetEnvironmentVariable("PATH")
        Try
            Environment.SetEnvironmentVariable("PATH", Path.Combine(folder, "bin") & ":" & searchPath)
            MusicBeeApplication.Commands.Invoke(ApplicationCommand.FileOpenWindowsExplorer, New Url(NativeIO.FromSystemPath(song)))
            Assert.Equal({folder}, ReadWhenWritten(output))
        Finally
            Environment.SetEnvironmentVariable("PATH", searchPath)
        End Try
    End Sub

    ''' <summary>
    ''' A library (not portable) moved with its music to another folder: at the next start the
    ''' remap dialog offers the new folder for the old one.
    ''' </summary>
    <Fact>
    Public Sub TheRemapDialogOffersTheNewFolderOfAMovedLibrary()
        Dim oldFolder As String = NewFolder("old")
        Dim movedFolder As String = Path.Combine(NewFolder("moved"), "library")
        OpenLibrary(oldFolder, Path.Combine(oldFolder, "music"))
        FileManager.FlushCache()
        Library.Settings.Save()
        Directory.Move(oldFolder, movedFolder)
        Dim portable As Boolean = EnvironmentSettings.PortableMode
        Try
            EnvironmentSettings.PortableMode = False
            Library.OpenLibrary(New FolderLocation(NativeIO.FromSystemPath(movedFolder)))
            Using dialog As New RemapMusicFoldersDialog()
                Assert.Equal({New FolderLocation(NativeIO.FromSystemPath(oldFolder))}, dialog.SourceFolders)
                Assert.Equal(New FolderLocation(NativeIO.FromSystemPath(movedFolder)).Location, dialog.Controls.Find("mapTo0", True).Single().Text)
            End Using
        Finally
            EnvironmentSettings.PortableMode = portable
        End Try
    End Sub

    ''' <summary>
    ''' After Update in the remap dialog at start, the saved Now Playing list (not yet brought back)
    ''' is kept with its entries in the library's new folder, and that folder is the library's
    ''' original one, so the next start does not offer the remap again.
    ''' </summary>
    <Fact>
    Public Sub TheRemapAtStartKeepsTheNowPlayingListAndIsNotOfferedAgain()
        Dim oldFolder As String = NewFolder("before")
        Dim moved As New FolderLocation(NativeIO.FromSystemPath(Path.Combine(NewFolder("after"), "library")))
        OpenLibrary(oldFolder, Path.Combine(oldFolder, "music"))
        Library.Playlists.SaveNowPlayingList(FileManager.GetLibraryFiles(MediaCategory.Music, False))
        FileManager.FlushCache()
        Library.Settings.Save()
        Directory.Move(oldFolder, NativeIO.ToSystemPath(moved))
        Dim portable As Boolean = EnvironmentSettings.PortableMode, dataFolder As FolderLocation = EnvironmentSettings.ApplicationDataPath
        Using user As New Timer With {.Interval = 100}
            AddHandler user.Tick, Sub()
                                      For Each dialog As RemapMusicFoldersDialog In Application.OpenForms.OfType(Of RemapMusicFoldersDialog)().ToArray()
                                          DirectCast(GetType(RemapMusicFoldersDialog).GetField("actionButton", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(dialog), MusicBee.Controls.Button).PerformClick()
                                      Next
                                  End Sub
            Try
                EnvironmentSettings.PortableMode = False
                ' The user settings as at a first start, kept in the test's own folder.
                EnvironmentSettings.ApplicationDataPath = New FolderLocation(NewFolder("settings"))
                GetType(UserConfiguration).GetMethod("LoadSettingsFile", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).Invoke(Nothing, {Url.Empty, Nothing})
                Library.OpenLibrary(moved)
                user.Start()
                GetType(MusicBeeApplication).GetMethod("RemapLibraryFolders", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).Invoke(Nothing, Nothing)
            Finally
                user.Stop()
                EnvironmentSettings.PortableMode = portable
                EnvironmentSettings.ApplicationDataPath = dataFolder
            End Try
        End Using
        Assert.Equal(moved, Library.OriginalPath)
        Assert.Equal(2, New PlaylistInfo(FileLocation.BuildUrl(moved, "NowPlaying.mbp"), PlaylistFormat.Mbp).GetLinks().Where(Function(link) moved.IsParentOf(link)).Count())
    End Sub

    ''' <summary>
    ''' When the subscriptions' paths are reset from an old folder (as the remap at start does), a
    ''' subscription whose own download folder lies under it gets the new folder for its next
    ''' downloads, where its episodes were moved.
    ''' </summary>
    <Fact>
    Public Sub ASubscriptionsOwnFolderFollowsItsEpisodesWhenThePathsAreReset()
        Library.OpenLibrary(New FolderLocation(NativeIO.FromSystemPath(NewFolder("podcast-library"))))
        SubscriptionManager.LoadSubscriptions()
        Dim oldFolder As New FolderLocation(NativeIO.FromSystemPath(NewFolder("podcasts-before")))
        Library.Settings.Subscriptions.RootFolderPath = New FolderLocation(NativeIO.FromSystemPath(NewFolder("podcasts-after")))
        Dim feed As New Subscription With {.Name = "Field Recordings Weekly", .Url = New Url("http://podcasts.example/field-recordings.xml"), .SaveToFolder = FolderLocation.BuildPath(oldFolder, "Walks")}
        SubscriptionManager.Save(feed, False)

        SubscriptionManager.ResetSubscriptionsPath(oldFolder)

        Assert.Equal(FolderLocation.BuildPath(Library.Settings.Subscriptions.RootFolderPath, "Walks"), SubscriptionManager.GetSubscriptionNonTemplatedFolder(feed))
    End Sub

    ''' <summary>
    ''' A language file in the Localisation folder beside the program, as the language list shows
    ''' it, is the one that is loaded.
    ''' </summary>
    <Fact>
    Public Sub ALanguageOfTheLocalisationFolderIsLoaded()
        Dim folder As String = Path.Combine(NativeIO.ToSystemPath(EnvironmentSettings.StartupPath), "Localisation")
        Directory.CreateDirectory(folder)
        IO.File.WriteAllText(Path.Combine(folder, "Testish.lng"), "#Main.menu.MusicBee#" & vbTab & "MusikBiene" & vbLf)
        Try
            Assert.Contains("Testish", Localisation.GetLanguages())
            Localisation.Load("Testish")
            Assert.Equal("MusikBiene", Localisation.GetTranslation("Main.menu.MusicBee", "MusicBee"))
        Finally
            Localisation.Load("English")
            Directory.Delete(folder, True)
        End Try
    End Sub

    ''' <summary>
    ''' A folder search (Locate Missing Files searches the drive of the missing file) does not go
    ''' into a linked folder: a link to a folder above it, as /proc has, never ended.
    ''' </summary>
    <Fact>
    Public Sub AFolderSearchDoesNotGoIntoALinkedFolder()
        Dim album As String = Directory.CreateDirectory(Path.Combine(NewFolder("walk"), "Album")).FullName
        IO.File.WriteAllText(Path.Combine(album, "a.mp3"), "a")
        Process.Start("ln", "-s .. " & Path.Combine(album, "up")).WaitForExit()
        Assert.Single(NativeIO.Directory.EnumerateFiles(New FolderLocation(NativeIO.FromSystemPath(Path.Combine(root, "walk"))), "*.mp3", MusicBee.Win32.DirectorySearchOption.AllDirectories, False, False))
    End Sub

End Class
