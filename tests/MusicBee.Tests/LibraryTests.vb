Imports System.IO
Imports MusicBee.Media
Imports Xunit

''' <summary>
''' The library part through its own classes: the file-type rules read from Configuration.xml, tags
''' written to a file and read back (Media.File with TagLibSharp), and a library created, filled
''' from a folder and opened again (Library, FileManager).
''' </summary>
<Collection("Library")>
Public Class LibraryTests

    Private Shared ReadOnly root As String = Path.Combine(Path.GetTempPath(), "LibraryTests")

    ''' <summary>
    ''' Reads the supported files of the shipped Configuration.xml, as the start does.
    ''' </summary>
    Private Shared Sub LoadSupportedFiles()
        Using stream As New FileStream(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Configuration.xml"), FileMode.Open, FileAccess.Read)
            Dim reader As New XmlStreamReader(stream)
            Do While Not reader.EndOfStream
                If reader.GetNextElement().Id = "SupportedFiles" Then
                    Media.File.LoadSupportedCodecs(reader)
                    Exit Do
                End If
            Loop
        End Using
    End Sub

    ''' <summary>Writes a second of 16-bit stereo PCM WAV.</summary>
    Private Shared Function WriteWav(ByVal folder As String, ByVal name As String) As String
        Const rate As Integer = 8000
        Directory.CreateDirectory(folder)
        Dim filePath As String = Path.Combine(folder, name & ".wav")
        Using writer As New BinaryWriter(IO.File.Create(filePath))
            writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
            writer.Write(36 + rate * 4)
            writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            writer.Write(16)
            writer.Write(CShort(1))
            writer.Write(CShort(2))
            writer.Write(rate)
            writer.Write(rate * 4)
            writer.Write(CShort(4))
            writer.Write(CShort(16))
            writer.Write(Text.Encoding.ASCII.GetBytes("data"))
            writer.Write(rate * 4)
            For i As Integer = 0 To rate - 1
                Dim sample As Short = CShort(Math.Sin(2 * Math.PI * 440 * i / rate) * 12000)
                writer.Write(sample)
                writer.Write(sample)
            Next
        End Using
        Return filePath
    End Function

    Private Shared Function NewFolder(ByVal name As String) As String
        Dim folder As String = Path.Combine(root, name)
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    <Fact>
    Public Sub FileTypesComeFromConfiguration()
        LoadSupportedFiles()
        Assert.Equal(FileCodec.Flac, Media.File.GetCodecFromUrl(New Url("C:\Music\a.FLAC")))
        Assert.Equal(FileCodec.Unknown, Media.File.GetCodecFromUrl(New Url("C:\Music\a.txt")))
        Assert.True(Media.File.IsVideoFile(New Url("C:\Video\a.mkv")))
        Assert.False(Media.File.IsAudioFile(New Url("C:\Video\a.mkv")))
        Assert.True(Media.File.IsAudioFile(New Url("C:\Music\a.mp3")))
        Assert.True(Media.File.IsPlaylistFile(New Url("C:\Music\a.m3u8")))
        Assert.True(Media.File.IsSmartPlaylist(New Url("C:\Playlists\a.xautopf")))
        Assert.Equal(".m3u", Media.File.GetPlaylistFilenameExtension(PlaylistFormat.M3uExtended))
        Assert.Equal(FileTagFormats.VorbisComment, Media.File.GetTagFormatFromUrl(New Url("C:\Music\a.ogg")))
        Assert.True(Media.File.IsLosslessCodec(FileCodec.Flac))
    End Sub

    <Fact>
    Public Sub TagsWrittenToAFileReadBackTheSame()
        LoadSupportedFiles()
        Dim url As New Url(WriteWav(NewFolder("tags"), "song"))
        Dim file As New MediaFile(url)
        Assert.Equal(MediaFileStatus.Opened, file.Status)
        file(TagCode.Title) = "A Song"
        file(TagCode.Artist) = "An Artist"
        file(TagCode.Album) = "An Album"
        file(TagCode.Genre) = "Jazz"
        file(TagCode.Year) = "1999"
        file(TagCode.TrackNo) = "7"
        file.Rating = 80
        Dim cover As New Picture(PictureCategory.AlbumCover, New Byte() {&H89, &H50, &H4E, &H47, 1, 2, 3, 4})
        Media.File.SaveFile(file, New List(Of Picture) From {cover})

        Dim reread As New MediaFile(url)
        Assert.Equal("A Song", reread(TagCode.Title))
        Assert.Equal("An Artist", reread(TagCode.Artist))
        Assert.Equal("An Album", reread(TagCode.Album))
        Assert.Equal("Jazz", reread(TagCode.Genre))
        Assert.Equal("1999", reread(TagCode.Year))
        Assert.Equal("7", reread(TagCode.TrackNo))
        Assert.Equal(80, reread.Rating)
        Assert.Equal(1000, reread.Duration.MilliSeconds)
        Dim pictures As List(Of Picture) = Media.File.GetFileArtwork(url)
        Assert.Equal(1, pictures.Count)
        Assert.Equal(PictureCategory.AlbumCover, pictures(0).Properties.Category)
        Assert.True(Picture.Equals(cover.Data, pictures(0).Data))
    End Sub

    <Fact>
    Public Sub ALibraryIsCreatedFilledFromAFolderAndOpenedAgain()
        LoadSupportedFiles()
        Dim musicFolder As String = NewFolder("music")
        For Each name As String In {"one", "two"}
            Dim song As New MediaFile(New Url(WriteWav(musicFolder, name)))
            song(TagCode.Title) = "Title " & name
            song(TagCode.Artist) = "Artist " & name
            Media.File.SaveFile(song, Nothing)
        Next
        Dim libraryFolder As String = NewFolder("library")

        Library.OpenLibrary(New FolderLocation(libraryFolder))
        Assert.Empty(FileManager.GetLibraryFiles(MediaCategory.Music, False))
        Dim actions As List(Of ReorganisationAction) = Library.Import.GetAssessment(New List(Of FolderLocation) From {New FolderLocation(musicFolder)}, False, False, False, Nothing, False, Nothing)
        Library.Import.ImportFiles(actions)
        FileManager.FlushCache()
        Assert.True(IO.File.Exists(Path.Combine(libraryFolder, "MusicBeeLibrary.mbl")))

        Library.OpenLibrary(New FolderLocation(libraryFolder))
        Dim files As List(Of MediaFile) = FileManager.GetLibraryFiles(MediaCategory.Music, False)
        Assert.Equal(2, files.Count)
        files.Sort(Function(a, b) String.Compare(a(TagCode.Title), b(TagCode.Title), StringComparison.Ordinal))
        Assert.Equal("Title one", files(0)(TagCode.Title))
        Assert.Equal("Artist two", files(1)(TagCode.Artist))
        FileManager.FlushCache()
    End Sub

    <Fact>
    Public Sub LibrarySettingsAreKeptWithTheLibrary()
        Dim libraryFolder As String = NewFolder("settings")
        Library.RootFolderPath = New FolderLocation(libraryFolder)
        Library.Settings.Load(Library.RootFolderPath)
        Library.Settings.FolderMonitor.MonitoredFolders.Add(New FolderLocation(Path.Combine(libraryFolder, "in")))
        Library.Settings.ExportTagData = True
        Library.Settings.Save()

        Library.Settings.Load(Library.RootFolderPath)
        Assert.True(Library.Settings.ExportTagData)
        Assert.Equal(1, Library.Settings.FolderMonitor.MonitoredFolders.Count)
        Library.Settings.Load(New FolderLocation(NewFolder("fresh")))
        Assert.False(Library.Settings.ExportTagData)
        Assert.Empty(Library.Settings.FolderMonitor.MonitoredFolders)
    End Sub

    ''' <summary>
    ''' Create New in the library chooser, at start (no library open) and from a running player,
    ''' writes the new library's settings to its own folder; the open library keeps its own.
    ''' </summary>
    ''' <summary>
    ''' A reopened library's monitored folder is refreshed (the start's status check and Reload
    ''' Hard): a file put there since comes into the library.
    ''' </summary>
    <Fact>
    Public Sub ARefreshAddsANewFileOfAMonitoredFolder()
        LoadSupportedFiles()
        Dim libraryFolder As String = NewFolder("monitoredlibrary")
        Dim musicFolder As String = NewFolder("monitored")
        Library.OpenLibrary(New FolderLocation(libraryFolder))
        Library.Settings.FolderMonitor.MonitoredFolders.Add(New FolderLocation(musicFolder.Replace("/"c, "\"c) & "\"))
        Library.Settings.Save()
        WriteWav(musicFolder, "new")
        Library.OpenLibrary(New FolderLocation(libraryFolder))
        FileManager.RefreshLibrary(0, 0, 0, New List(Of MediaFile))
        Dim files As List(Of MediaFile) = FileManager.GetLibraryFiles(MediaCategory.Music, False)
        Library.Settings.FolderMonitor.MonitoredFolders.Clear()
        FileManager.FlushCache()
        Assert.Equal(1, files.Count)
    End Sub

    <Fact>
    Public Sub ANewLibrarysSettingsGoToItsOwnFolder()
        Dim first As New FolderLocation(NewFolder("first")), second As New FolderLocation(NewFolder("second"))
        Library.RootFolderPath = Nothing
        Library.Settings.Save(New LibraryConfigurationParameters With {.LibraryPath = first})
        Library.RootFolderPath = first
        Library.Settings.Load(first)
        Library.Settings.ExportTagData = True
        Library.Settings.Save(New LibraryConfigurationParameters With {.LibraryPath = second, .IgnoreFileSize = 20})
        Assert.True(Library.Settings.ExportTagData)
        Library.Settings.Load(second)
        Assert.Equal(second, Library.OriginalPath)
        Assert.Equal({False, True}, {Library.Settings.ExportTagData, Library.Settings.FolderMonitor.IgnoreSmallFiles})
    End Sub

    ''' <summary>
    ''' Organising two tracks of an album whose cover is linked as an organised copy (a file move
    ''' to another folder) leaves one cover there, named as the artwork naming rule says.
    ''' </summary>
    <Fact>
    Public Sub OrganisingTheTracksOfAnAlbumKeepsOneCoverNamedByTheRule()
        LoadSupportedFiles()
        Dim folder As String = NewFolder("organise")
        Dim cover As String = Path.Combine(folder, "cover.jpg")
        Using image As New Bitmap(4, 4)
            image.Save(cover, Imaging.ImageFormat.Jpeg)
        End Using
        Dim target As String = Path.Combine(folder, "organised")
        Dim rules As FileNamingConvention = MusicBee.Settings.TaggingSettings.Artwork.NamingRules
        MusicBee.Settings.TaggingSettings.Artwork.NamingRules = New FileNamingConvention With {.Rules = {New NamingRule(CType(0, TagCode), "Cover.jpg")}}
        Dim charMapping As KeyValuePair(Of Char, String)() = MusicBee.Settings.EnvironmentConfiguration.CustomInvalidCharMapping
        MusicBee.Settings.EnvironmentConfiguration.CustomInvalidCharMapping = {}
        ' The application data folder is where a move keeps its temporary files.
        Dim applicationData As FolderLocation = MusicBee.Settings.EnvironmentSettings.ApplicationDataPath
        MusicBee.Settings.EnvironmentSettings.ApplicationDataPath = New FolderLocation(root)
        Try
            For Each name As String In {"one", "two"}
                Dim song As New MediaFile(New Url(WriteWav(folder, name).Replace("/"c, "\"c)))
                song.Artwork.Add(New PictureInformation(PictureCategory.FrontCover, "", PictureLocations.LinkToOrganisedCopy, New Url(cover.Replace("/"c, "\"c)), Nothing))
                FileManager.MoveFile(song, New Url(Path.Combine(target, name & ".wav").Replace("/"c, "\"c)), New List(Of KeyValuePair(Of Url, Url)), MediaCategory.None, Nothing)
            Next
        Finally
            MusicBee.Settings.TaggingSettings.Artwork.NamingRules = rules
            MusicBee.Settings.EnvironmentConfiguration.CustomInvalidCharMapping = charMapping
            MusicBee.Settings.EnvironmentSettings.ApplicationDataPath = applicationData
        End Try
        Assert.Equal({"Cover.jpg"}, Directory.GetFiles(target, "*.jpg").Select(Function(file) Path.GetFileName(file)))
    End Sub

    ''' <summary>
    ''' A cue sheet track scanned in and then played keeps its sheet's tracks in the library: the
    ''' play count goes to the sheet's track, not over the file holding the sheet.
    ''' </summary>
    <Fact>
    Public Sub APlayedCueSheetTrackKeepsTheSheetsTracksInTheLibrary()
        LoadSupportedFiles()
        Dim musicFolder As String = NewFolder("cuesheet")
        WriteWav(musicFolder, "live")
        IO.File.WriteAllText(Path.Combine(musicFolder, "live.cue"), "FILE ""live.wav"" WAVE" & vbCrLf & "  TRACK 01 AUDIO" & vbCrLf & "    TITLE ""One""" & vbCrLf & "    INDEX 01 00:00:00" & vbCrLf & "  TRACK 02 AUDIO" & vbCrLf & "    TITLE ""Two""" & vbCrLf & "    INDEX 01 00:00:50")
        Library.OpenLibrary(New FolderLocation(NewFolder("cuesheetlibrary")))
        Library.Import.ImportFiles(Library.Import.GetAssessment(New List(Of FolderLocation) From {New FolderLocation(musicFolder)}, False, False, False, Nothing, False, Nothing))
        PlayManager.UpdatePlayCounter(FileManager.GetLibraryFiles(MediaCategory.Music, True)(0), True)
        Assert.Equal({"One", "Two"}, FileManager.GetLibraryFiles(MediaCategory.Music, True).Select(Function(file) file(TagCode.Title)))
        FileManager.FlushCache()
    End Sub

    ''' <summary>
    ''' A title edit of a library file, saved in the background: once it is written, a rescan of the
    ''' file reads what the disk holds (here a later title set by another program), not the save.
    ''' </summary>
    <Fact>
    Public Sub ARescanAfterABackgroundSaveReadsTheFileOnDisk()
        LoadSupportedFiles()
        Dim musicFolder As String = NewFolder("backgroundsave")
        Dim song As New MediaFile(New Url(WriteWav(musicFolder, "song")))
        song(TagCode.Title) = "Old"
        Media.File.SaveFile(song, Nothing)
        Dim applicationData As FolderLocation = MusicBee.Settings.EnvironmentSettings.ApplicationDataPath
        MusicBee.Settings.EnvironmentSettings.ApplicationDataPath = New FolderLocation(root)
        Library.OpenLibrary(New FolderLocation(NewFolder("backgroundsavelibrary")))
        Library.Import.ImportFiles(Library.Import.GetAssessment(New List(Of FolderLocation) From {New FolderLocation(musicFolder)}, False, False, False, Nothing, False, Nothing))
        Dim file As MediaFile = FileManager.GetLibraryFiles(MediaCategory.Music, False)(0)
        Dim pending As MediaFile = Nothing
        Try
            file(TagCode.Title) = "New"
            FileManager.SaveFiles({New FileSaveInformation(file)})
            For i As Integer = 1 To 100
                If Not FileManager.TryGetPendingUnsavedFile(file.Url, pending) AndAlso New MediaFile(file.Url).Tags(TagCode.Title) = "New" Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Dim outside As New MediaFile(file.Url)
            outside(TagCode.Title) = "Outside"
            Media.File.SaveFile(outside, Nothing)

            FileManager.Synchronise(file, True)
        Finally
            MusicBee.Settings.EnvironmentSettings.ApplicationDataPath = applicationData
        End Try
        Assert.Equal("Outside", file(TagCode.Title))
        FileManager.FlushCache()
    End Sub

    ''' <summary>
    ''' An edit saved at once to a library file that another program holds open fails and asks to
    ''' retry; with the file let go and Retry chosen, the edit is written to the file.
    ''' </summary>
    <Fact>
    Public Sub RetryAfterAFailedSaveWritesTheEditToTheFile()
        LoadSupportedFiles()
        Dim musicFolder As String = NewFolder("retrysave")
        Dim song As String = WriteWav(musicFolder, "song")
        Dim applicationData As FolderLocation = MusicBee.Settings.EnvironmentSettings.ApplicationDataPath
        MusicBee.Settings.EnvironmentSettings.ApplicationDataPath = New FolderLocation(root)
        Library.OpenLibrary(New FolderLocation(NewFolder("retrysavelibrary")))
        Library.Import.ImportFiles(Library.Import.GetAssessment(New List(Of FolderLocation) From {New FolderLocation(musicFolder)}, False, False, False, Nothing, False, Nothing))
        Dim file As MediaFile = FileManager.GetLibraryFiles(MediaCategory.Music, False)(0).Clone()
        file(TagCode.Title) = "New"
        Dim guiThread As Integer = MusicBeeApplication.GuiThreadId
        MusicBeeApplication.GuiThreadId = Threading.Thread.CurrentThread.ManagedThreadId
        Dim otherProgram As New FileStream(song, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        Dim asked As Boolean = False
        Using user As New Windows.Forms.Timer With {.Interval = 100}
            AddHandler user.Tick, Sub()
                                      For Each prompt As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().Where(Function(f) f.Controls.OfType(Of Windows.Forms.Button)().Any(Function(b) b.Text = "Retry")).ToArray()
                                          asked = True
                                          otherProgram.Dispose()
                                          prompt.Controls.OfType(Of Windows.Forms.Button)().First(Function(b) b.Text = "Retry").PerformClick()
                                      Next
                                  End Sub
            user.Start()
            Try
                FileManager.SaveFiles({New FileSaveInformation(file, -1, True)}, False)
            Finally
                user.Stop()
                otherProgram.Dispose()
                MusicBeeApplication.GuiThreadId = guiThread
                MusicBee.Settings.EnvironmentSettings.ApplicationDataPath = applicationData
            End Try
        End Using
        Assert.True(asked)
        Assert.Equal("New", New MediaFile(file.Url).Tags(TagCode.Title))
        FileManager.FlushCache()
    End Sub

    ''' <summary>
    ''' A cover kept beside a library file, given to it while its title edit waits to be saved
    ''' (the save queue held here, as while the saver is busy), joins that save: the file is
    ''' queued once, and the title reaches the file.
    ''' </summary>
    <Fact>
    Public Sub ArtworkGivenToAFileWaitingToBeSavedJoinsItsSave()
        LoadSupportedFiles()
        Dim musicFolder As String = NewFolder("pendingartwork")
        WriteWav(musicFolder, "song")
        Dim cover As String = Path.Combine(musicFolder, "cover.jpg")
        Using image As New Drawing.Bitmap(8, 8)
            image.Save(cover, Drawing.Imaging.ImageFormat.Jpeg)
        End Using
        Dim applicationData As FolderLocation = MusicBee.Settings.EnvironmentSettings.ApplicationDataPath
        MusicBee.Settings.EnvironmentSettings.ApplicationDataPath = New FolderLocation(root)
        Library.OpenLibrary(New FolderLocation(NewFolder("pendingartworklibrary")))
        Library.Import.ImportFiles(Library.Import.GetAssessment(New List(Of FolderLocation) From {New FolderLocation(musicFolder)}, False, False, False, Nothing, False, Nothing))
        Dim file As MediaFile = FileManager.GetLibraryFiles(MediaCategory.Music, False)(0)
        Dim edited As MediaFile = file.Clone()
        edited(TagCode.Title) = "New"
        Dim picture As New Picture(New PictureInformation(PictureCategory.FrontCover, "", PictureLocations.LinkToSource, New Url(Win32.NativeIO.FromSystemPath(cover)), Nothing), New BufferedData(IO.File.ReadAllBytes(cover)))
        Dim queue As Object = GetType(FileManager).GetNestedType("FileSaveManager", Reflection.BindingFlags.NonPublic).GetField("pendingUnsavedFiles", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
        Dim queued As Integer
        Dim pending As MediaFile = Nothing
        Try
            Threading.Monitor.Enter(queue)
            Try
                FileManager.SaveFile(New FileSaveInformation(edited, TagUndoManager.GetNextBatchId("Edit")))
                ArtworkHelper.SaveArtwork(New List(Of MediaFile) From {file}, picture)
                queued = FileManager.PendingUnsavedFileCount
            Finally
                Threading.Monitor.Exit(queue)
            End Try
            For i As Integer = 1 To 100
                If Not FileManager.TryGetPendingUnsavedFile(file.Url, pending) AndAlso New MediaFile(file.Url).Tags(TagCode.Title) = "New" Then Exit For
                Threading.Thread.Sleep(100)
            Next
        Finally
            MusicBee.Settings.EnvironmentSettings.ApplicationDataPath = applicationData
        End Try
        Assert.Equal(1, queued)
        Assert.Equal("New", New MediaFile(file.Url).Tags(TagCode.Title))
        FileManager.FlushCache()
    End Sub

    ''' <summary>
    ''' With auto-organise on, a title edit of a library file, saved in the background, moves the
    ''' file to the path the organisation rule's pattern gives.
    ''' </summary>
    <Fact>
    Public Sub ASavedTagEditMovesTheFileToTheOrganisationRulesPath()
        LoadSupportedFiles()
        Dim musicFolder As String = NewFolder("autoorganise")
        Dim song As New MediaFile(New Url(WriteWav(musicFolder, "song")))
        song(TagCode.Artist) = "Nora"
        song(TagCode.Title) = "Old"
        Media.File.SaveFile(song, Nothing)
        Dim applicationData As FolderLocation = MusicBee.Settings.EnvironmentSettings.ApplicationDataPath
        MusicBee.Settings.EnvironmentSettings.ApplicationDataPath = New FolderLocation(root)
        Library.OpenLibrary(New FolderLocation(NewFolder("autoorganiselibrary")))
        Library.Import.ImportFiles(Library.Import.GetAssessment(New List(Of FolderLocation) From {New FolderLocation(musicFolder)}, False, False, False, Nothing, False, Nothing))
        Dim rules As FileOrganisation() = Library.Organisation.MusicOrganisation
        Dim folder As String = musicFolder.Replace("/"c, "\"c)
        Library.Organisation.MusicOrganisation = {New FileOrganisation With {.Enabled = True, .FromRootFolderPath = New FolderLocation(folder), .FileNaming = New FileNamingConvention(True, folder, True, NamingConvention.GetRules("<Artist>\<Title>"), True)}}
        Library.KeepOrganised = True
        Dim charMapping As KeyValuePair(Of Char, String)() = MusicBee.Settings.EnvironmentConfiguration.CustomInvalidCharMapping
        MusicBee.Settings.EnvironmentConfiguration.CustomInvalidCharMapping = {}
        Dim organised As String = Path.Combine(musicFolder, "Nora", "New.wav")
        Try
            Dim file As MediaFile = FileManager.GetLibraryFiles(MediaCategory.Music, False)(0)
            file(TagCode.Title) = "New"
            FileManager.SaveFiles({New FileSaveInformation(file)})
            For i As Integer = 1 To 100
                If IO.File.Exists(organised) Then Exit For
                Threading.Thread.Sleep(100)
            Next
        Finally
            Library.KeepOrganised = False
            MusicBee.Settings.EnvironmentConfiguration.CustomInvalidCharMapping = charMapping
            Library.Organisation.MusicOrganisation = rules
            MusicBee.Settings.EnvironmentSettings.ApplicationDataPath = applicationData
        End Try
        Assert.True(IO.File.Exists(organised))
        Assert.False(IO.File.Exists(Path.Combine(musicFolder, "song.wav")))
    End Sub

    ''' <summary>
    ''' A cue sheet track's encoded URL ("live.wav#2", as the duplicates manager keeps it) gives
    ''' that track back.
    ''' </summary>
    <Fact>
    Public Sub ACueSheetTracksEncodedUrlGivesThatTrack()
        LoadSupportedFiles()
        Dim musicFolder As String = NewFolder("cueurl")
        WriteWav(musicFolder, "live")
        IO.File.WriteAllText(Path.Combine(musicFolder, "live.cue"), "FILE ""live.wav"" WAVE" & vbCrLf & "  TRACK 01 AUDIO" & vbCrLf & "    TITLE ""One""" & vbCrLf & "    INDEX 01 00:00:00" & vbCrLf & "  TRACK 02 AUDIO" & vbCrLf & "    TITLE ""Two""" & vbCrLf & "    INDEX 01 00:00:50")
        Library.OpenLibrary(New FolderLocation(NewFolder("cueurllibrary")))
        Library.Import.ImportFiles(Library.Import.GetAssessment(New List(Of FolderLocation) From {New FolderLocation(musicFolder)}, False, False, False, Nothing, False, Nothing))
        For Each track As MediaFile In FileManager.GetLibraryFiles(MediaCategory.Music, True)
            Assert.Equal(track(TagCode.Title), FileManager.GetFileFromEncodedUrl(FileManager.GetFileUrl(track))(TagCode.Title))
        Next
        FileManager.FlushCache()
    End Sub

    ''' <summary>
    ''' An auto playlist limited to one album keeps every track of the album it takes, also those
    ''' that come after a track of a refused album.
    ''' </summary>
    <Fact>
    Public Sub AnAlbumLimitKeepsTheWholeAlbumItTakes()
        Dim files As New List(Of MediaFile)
        For Each name As String In {"A\1", "B\1", "A\2"}
            Dim file As New MediaFile With {.Url = New Url("C:\Music\" & name & ".wav"), .PlayCount = CUShort(3 - files.Count)}
            file(TagCode.Album) = name.Substring(0, 1)
            files.Add(file)
        Next
        Dim query As New Query With {.LimitEnabled = True, .LimitType = QueryLimitType.Albums, .LimitCount = 1, .LimitSelectedBy = QueryLimitBy.MostOftenPlayed}
        Assert.Equal({"C:\Music\A\1.wav", "C:\Music\A\2.wav"}, FileManager.GetFiles(query, files).Select(Function(file) file.Url.Location))
    End Sub

    ''' <summary>
    ''' Runs a copy or move job of one song into a folder with replacement off, on the test's
    ''' thread, taken as the window's thread, since the test has no main window.
    ''' </summary>
    Private Shared Sub TransferBesideNamesakes(ByVal target As String, ByVal transferType As FileTransferType)
        LoadSupportedFiles()
        IO.File.WriteAllText(Path.Combine(target, "song.wav"), "kept")
        IO.File.WriteAllText(Path.Combine(target, "song (2).wav"), "kept")
        Dim song As New MediaFile(New Url(Win32.NativeIO.FromSystemPath(WriteWav(NewFolder("transfersource"), "song"))))
        Dim task As TaskManager.TaskThread = TaskManager.CreateTaskThread(Nothing, Nothing)
        task.Parameters = Activator.CreateInstance(GetType(TransferFileManager).GetNestedType("FileTransferParameters", Reflection.BindingFlags.NonPublic), New List(Of MediaFile) From {song}, New FolderInfo(New FolderLocation(Win32.NativeIO.FromSystemPath(target))), transferType, FileTransferReplaceFile.No, Nothing, Nothing)
        Dim guiThread As Integer = MusicBeeApplication.GuiThreadId
        MusicBeeApplication.GuiThreadId = Threading.Thread.CurrentThread.ManagedThreadId
        Try
            GetType(TransferFileManager).GetMethod("ExecuteTask", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {New TaskManager.TaskParameters(task, task.Parameters)})
        Finally
            MusicBeeApplication.GuiThreadId = guiThread
        End Try
    End Sub

    ''' <summary>
    ''' A copy with replacement off into a folder that holds the name and its first numbered
    ''' alternative takes the next number of the original name.
    ''' </summary>
    <Fact>
    Public Sub ACopyBesideTwoNamesakesTakesTheNextNumber()
        Dim target As String = NewFolder("copytarget")
        TransferBesideNamesakes(target, FileTransferType.CopyFiles)
        Assert.True(IO.File.Exists(Path.Combine(target, "song (3).wav")))
    End Sub

    ''' <summary>
    ''' A move with replacement off beside the name and its first numbered alternative takes the
    ''' next number of the original name too.
    ''' </summary>
    <Fact>
    Public Sub AMoveBesideTwoNamesakesTakesTheNextNumber()
        Dim target As String = NewFolder("movetarget")
        TransferBesideNamesakes(target, FileTransferType.MoveFiles)
        Assert.True(IO.File.Exists(Path.Combine(target, "song (3).wav")))
    End Sub

    ''' <summary>
    ''' An XSPF playlist with a track commented out lists only the track outside the comment.
    ''' </summary>
    <Fact>
    Public Sub AnXspfPlaylistLeavesOutACommentedOutTrack()
        Dim folder As String = NewFolder("xspf")
        Dim xspf As String = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf &
            "<playlist version=""1"" xmlns=""http://xspf.org/ns/0/"">" & vbLf &
            "<trackList>" & vbLf &
            "<!-- <track><location>" & Path.Combine(folder, "old.wav") & "</location></track> -->" & vbLf &
            "<track><location>" & Path.Combine(folder, "new.wav") & "</location></track>" & vbLf &
            "</trackList>" & vbLf &
            "</playlist>"
        Dim playlist As New StaticPlaylist(New MemoryStream(Text.Encoding.UTF8.GetBytes(xspf)), New FolderLocation(folder))
        Assert.Equal({"new.wav"}, playlist.GetFiles().Select(Function(file) file.Url.Filename))
    End Sub

End Class

' The library, its settings and the settings file are shared by the whole test process: the tests
' that open them run one at a time, apart from the rest.
<CollectionDefinition("Library", DisableParallelization:=True)>
Public Class LibraryCollection
End Class
