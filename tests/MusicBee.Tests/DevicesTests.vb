Imports System.IO
Imports MusicBee.Media
Imports Xunit

''' <summary>
''' The devices part through the player's own classes: a playlist synchronised to a device that is
''' a folder (MassStorage) copies its files there, and a second synchronisation leaves the copies
''' already on the device alone.
''' </summary>
Public Class DevicesTests

    Private Shared ReadOnly root As String = Path.Combine(Path.GetTempPath(), "DevicesTests")

    Private Shared Function NewFolder(ByVal name As String) As String
        Dim folder As String = Path.Combine(root, name)
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Writes a tenth of a second of silent 8-bit mono PCM WAV.</summary>
    Private Shared Function WriteWav(ByVal folder As String, ByVal name As String) As String
        Const samples As Integer = 800
        Dim filePath As String = Path.Combine(folder, name & ".wav")
        Using writer As New BinaryWriter(IO.File.Create(filePath))
            writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
            writer.Write(36 + samples)
            writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            writer.Write(16)
            writer.Write(CShort(1))
            writer.Write(CShort(1))
            writer.Write(8000)
            writer.Write(8000)
            writer.Write(CShort(1))
            writer.Write(CShort(8))
            writer.Write(Text.Encoding.ASCII.GetBytes("data"))
            writer.Write(samples)
            writer.Write(Enumerable.Repeat(CByte(128), samples).ToArray())
        End Using
        Return filePath
    End Function

    ''' <summary>A folder device and a playlist of two songs kept elsewhere.</summary>
    Private Shared Function NewDeviceAndPlaylist(ByRef deviceFolder As String) As KeyValuePair(Of Storage, PlaylistInfo)
        Dim sourceFolder As String = NewFolder("source")
        deviceFolder = NewFolder("device")
        Dim device As New MassStorage(Nothing)
        device.RootFolderPath = New FolderLocation(deviceFolder)
        Dim playlist As New StaticPlaylist("Mix")
        playlist.AddFiles(New List(Of MediaFile) From {New MediaFile(New Url(WriteWav(sourceFolder, "one"))), New MediaFile(New Url(WriteWav(sourceFolder, "two")))})
        Return New KeyValuePair(Of Storage, PlaylistInfo)(device, playlist)
    End Function

    <Fact>
    Public Sub APlaylistSynchronisedToAFolderDeviceCopiesItsFilesThere()
        Dim deviceFolder As String = Nothing
        Dim setup As KeyValuePair(Of Storage, PlaylistInfo) = NewDeviceAndPlaylist(deviceFolder)

        setup.Key.Synchronise(setup.Value, Nothing)

        Assert.True(IO.File.Exists(Path.Combine(deviceFolder, "one.wav")))
        Assert.True(IO.File.Exists(Path.Combine(deviceFolder, "two.wav")))
        Assert.Equal(IO.File.ReadAllBytes(Path.Combine(root, "source", "one.wav")), IO.File.ReadAllBytes(Path.Combine(deviceFolder, "one.wav")))
        Assert.Equal(2, setup.Key.SyncProgressFileCount)
    End Sub

    <Fact>
    Public Sub FilesAlreadyOnTheDeviceAreNotCopiedAgain()
        Dim deviceFolder As String = Nothing
        Dim setup As KeyValuePair(Of Storage, PlaylistInfo) = NewDeviceAndPlaylist(deviceFolder)
        IO.File.WriteAllText(Path.Combine(deviceFolder, "one.wav"), "kept")

        setup.Key.Synchronise(setup.Value, Nothing)

        Assert.Equal("kept", IO.File.ReadAllText(Path.Combine(deviceFolder, "one.wav")))
        Assert.True(IO.File.Exists(Path.Combine(deviceFolder, "two.wav")))
        Assert.Equal(1, setup.Key.SyncProgressFileTotal)
    End Sub

    ''' <summary>
    ''' Podcast subscriptions exported as OPML (SubscriptionFileHelper.ExportOpml) import back as
    ''' feeds; a feed address ending in "?format=pcast" loses that ending.
    ''' </summary>
    <Fact>
    Public Sub SubscriptionsSavedAsOpmlReadBackAsFeeds()
        Dim opmlFile As String = Path.Combine(NewFolder("opml"), "podcasts.xml")
        Dim feed As New Subscription With {.Name = "News & Views", .Url = New Url("http://feeds.example/news?format=pcast")}

        OpmlOutline.SaveOpml(New List(Of Subscription) From {feed}, New Url(opmlFile))
        Dim outline As OpmlOutline = Nothing

        Assert.True(OpmlOutline.ParseOpml(IO.File.ReadAllText(opmlFile), True, outline))
        Assert.Equal("News & Views", outline.Feeds.Single().Key)
        Assert.Equal("http://feeds.example/news", outline.Feeds.Single().Value.Location)
    End Sub

    ''' <summary>A feed's English pubDate keeps its year on a machine whose own culture reads no English month names.</summary>
    <Fact>
    Public Sub AFeedsEnglishEpisodeDateKeepsItsYearUnderAnotherCulture()
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Dim feed As Subscription = Nothing
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("ar-SA")
        Try
            Assert.True(Subscription.TryParse("<rss><channel><title>Field Recordings Weekly</title><item><title>Tide</title><pubDate>Sat, 02 January 2010</pubDate><enclosure url=""http://podcasts.example/tide.mp3"" type=""audio/mpeg"" /></item></channel></rss>", feed))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.Equal(2010, feed.Episodes.Single().EpisodeDate.Year)
    End Sub

    ''' <summary>
    ''' An OPML import reads the feeds of every category outline, not only of the first.
    ''' </summary>
    <Fact>
    Public Sub OpmlImportReadsTheFeedsOfEveryCategory()
        Dim outline As OpmlOutline = Nothing
        Dim xml As String = "<opml><body><outline text=""News""><outline text=""A"" type=""rss"" xmlUrl=""http://a.example/"" /></outline>" &
                            "<outline text=""Music""><outline text=""B"" type=""rss"" xmlUrl=""http://b.example/"" /></outline></body></opml>"

        Assert.True(OpmlOutline.ParseOpml(xml, True, outline))
        Assert.Equal({"A", "B"}, outline.Feeds.Select(Function(f) f.Key))
    End Sub

    ''' <summary>
    ''' A folder device (Preferences > Devices > Add Virtual Device) is offered in Send To by its
    ''' folder's name.
    ''' </summary>
    <Fact>
    Public Sub AFolderDeviceIsLabelledByItsFoldersName()
        Dim device As New VirtualStorage(New FolderLocation(MusicBee.Win32.NativeIO.FromSystemPath(NewFolder("Walkman"))))
        Assert.Equal("Virtual Device (Walkman)", device.NamedDeviceLabel(True))
    End Sub

    ''' <summary>
    ''' A folder device set in the settings is found by the refresh the main window runs at start;
    ''' a playlist of two songs synchronised to it puts the songs and the playlist there, and a
    ''' safe removal takes the device off the list.
    ''' </summary>
    <Fact>
    Public Sub AFolderDeviceFromTheSettingsIsFoundSynchronisedAndSafelyRemoved()
        Dim deviceFolder As New FolderLocation(NewFolder("folderdevice"))
        Dim playlist As PlaylistInfo = NewDeviceAndPlaylist(Nothing).Value
        ' The program has a library open, with its playlists folder, and its data folder (where a
        ' device's file cache is kept).
        Dim playlistsFolder As FolderLocation = Library.Playlists.RootFolderPath
        Dim dataFolder As FolderLocation = Settings.EnvironmentSettings.ApplicationDataPath
        Library.Playlists.RootFolderPath = New FolderLocation(NewFolder("Playlists"))
        Settings.EnvironmentSettings.ApplicationDataPath = New FolderLocation(NewFolder("AppData"))
        Settings.StorageSettings.VirtualDeviceFolders.Add(deviceFolder)
        Try
            StorageManager.Refresh(True)
            Dim device As Storage = StorageManager.ActiveDevices.Find(Function(d) d.RootFolderPath = deviceFolder)
            Assert.True(device.Synchronise(playlist, Nothing))
            Assert.Equal(3, Directory.GetFiles(CStr(deviceFolder)).Length)
            Assert.True(device.Eject())
            Assert.DoesNotContain(device, StorageManager.ActiveDevices)
        Finally
            Settings.StorageSettings.VirtualDeviceFolders.Remove(deviceFolder)
            StorageManager.Refresh(False)
            Library.Playlists.RootFolderPath = playlistsFolder
            Settings.EnvironmentSettings.ApplicationDataPath = dataFolder
        End Try
    End Sub

    ''' <summary>
    ''' A folder device's summary, as the main window shows it for a device: a playlist
    ''' ticked there is in the device's settings at once, and the synchronisation that its
    ''' Synchronise starts copies the playlist's songs and writes the playlist, not the rest of the
    ''' library.
    ''' </summary>
    <Fact>
    Public Sub APlaylistTickedInADevicesSummaryIsWhatItsSynchronisationCopies()
        Dim deviceFolder As New FolderLocation(NewFolder("Walkman"))
        Dim playlistsFolder As FolderLocation = Library.Playlists.RootFolderPath
        Dim dataFolder As FolderLocation = Settings.EnvironmentSettings.ApplicationDataPath
        Library.Playlists.RootFolderPath = New FolderLocation(MusicBee.Win32.NativeIO.FromSystemPath(NewFolder("Playlists")))
        Settings.EnvironmentSettings.ApplicationDataPath = New FolderLocation(NewFolder("AppData"))
        Settings.StorageSettings.VirtualDeviceFolders.Add(deviceFolder)
        Try
            StorageManager.Refresh(True)
            Dim device As Storage = StorageManager.ActiveDevices.Find(Function(d) d.RootFolderPath = deviceFolder)
            Library.Playlists.CreatePlaylist(PlaylistFormat.Mbp, Nothing, "Mix", NewDeviceAndPlaylist(Nothing).Value.GetFiles(SortOrder.None))
            Using summary As New DeviceSummaryPanel()
                summary.Load(device)
                Dim playlists As CheckedListBox = summary.Controls.OfType(Of DeviceSettingsPanel)().Single().Controls.OfType(Of CheckedListBox)().Single()
                playlists.SetItemChecked(playlists.Items.IndexOf("Mix"), True)
            End Using

            Assert.True(device.Synchronise(Nothing))
            Assert.Equal({"Mix", "one", "two"}, Directory.GetFiles(CStr(deviceFolder)).Select(Function(file) Path.GetFileNameWithoutExtension(file)).OrderBy(Function(name) name))
        Finally
            Settings.StorageSettings.VirtualDeviceFolders.Remove(deviceFolder)
            StorageManager.Refresh(False)
            Library.Playlists.RootFolderPath = playlistsFolder
            Library.Playlists.InvalidateCache()
            Settings.EnvironmentSettings.ApplicationDataPath = dataFolder
        End Try
    End Sub

    ''' <summary>
    ''' The playlists chosen for a device are read back from the settings as the files they are
    ''' (with no folder separator after the name), so the choice holds after a restart.
    ''' </summary>
    <Fact>
    Public Sub ADevicesChosenPlaylistIsKeptByTheSettings()
        Dim settingsFile As String = Path.Combine(NewFolder("settings"), "settings.ini")
        Dim playlist As New FolderLocation(New Url(MusicBee.Win32.NativeIO.FromSystemPath(Path.Combine(root, "Mix.mbp"))))
        Dim devices As List(Of Storage) = Settings.StorageSettings.DeviceConfiguration
        Dim device As New VirtualStorage(New FolderLocation(MusicBee.Win32.NativeIO.FromSystemPath(NewFolder("Walkman"))))
        device.SyncSettings.SourcePlaylists.Add(playlist)
        Settings.StorageSettings.DeviceConfiguration = New List(Of Storage) From {device}
        Try
            Using writer As New XmlStreamWriter(New Url(settingsFile))
                writer.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
                writer.WriteLine("<ApplicationSettings>")
                Settings.StorageSettings.Save(writer)
                writer.WriteLine("</ApplicationSettings>")
            End Using
            Settings.StorageSettings.Load(New Settings.ApplicationSettings(settingsFile, False, Nothing))

            Assert.True(Settings.StorageSettings.DeviceConfiguration.Single().SyncSettings.SourcePlaylists.Contains(playlist))
        Finally
            Settings.StorageSettings.DeviceConfiguration = devices
        End Try
    End Sub

    ''' <summary>
    ''' Runs check on a virtual device (a folder, MassStorage) that synchronises the playlist Mix of
    ''' one and two, deletes unmatched files (asking first when confirmDeletion) and holds "removed".
    ''' </summary>
    Private Shared Sub WithADeviceHoldingAnUnmatchedFile(ByVal confirmDeletion As Boolean, ByVal check As Action(Of Storage, FolderLocation))
        Dim deviceFolder As New FolderLocation(NewFolder("Walkman"))
        Dim playlistsFolder As FolderLocation = Library.Playlists.RootFolderPath
        Dim dataFolder As FolderLocation = Settings.EnvironmentSettings.ApplicationDataPath
        Library.Playlists.RootFolderPath = New FolderLocation(MusicBee.Win32.NativeIO.FromSystemPath(NewFolder("Playlists")))
        Settings.EnvironmentSettings.ApplicationDataPath = New FolderLocation(NewFolder("AppData"))
        Settings.StorageSettings.VirtualDeviceFolders.Add(deviceFolder)
        Try
            ' The supported file types, which tell the device's music files, come from Configuration.xml.
            GetType(MusicBeeApplication).GetMethod("LoadConfigurationSettings", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).Invoke(Nothing, Nothing)
            StorageManager.Refresh(True)
            Dim device As Storage = StorageManager.ActiveDevices.Find(Function(d) d.RootFolderPath = deviceFolder)
            Dim playlist As PlaylistInfo = Library.Playlists.CreatePlaylist(PlaylistFormat.Mbp, Nothing, "Mix", NewDeviceAndPlaylist(Nothing).Value.GetFiles(SortOrder.None))
            device.SyncSettings.SourcePlaylists.Add(New FolderLocation(playlist.Url))
            device.SyncSettings.DeleteUnmatchedTargetFiles = True
            device.SyncSettings.ConfirmDeletion = confirmDeletion
            WriteWav(CStr(deviceFolder), "removed")
            check(device, deviceFolder)
        Finally
            Settings.StorageSettings.VirtualDeviceFolders.Remove(deviceFolder)
            StorageManager.Refresh(False)
            Library.Playlists.RootFolderPath = playlistsFolder
            Library.Playlists.InvalidateCache()
            Settings.EnvironmentSettings.ApplicationDataPath = dataFolder
        End Try
    End Sub

    ''' <summary>
    ''' A full synchronisation of a folder device set to delete unmatched files deletes the device's
    ''' music file that no synchronised file maps to, and reports it through the delete events.
    ''' </summary>
    <Fact>
    Public Sub AFullSynchronisationDeletesTheDevicesUnmatchedFiles()
        WithADeviceHoldingAnUnmatchedFile(False,
            Sub(device, deviceFolder)
                Dim deleted As New List(Of Url)
                AddHandler device.FileDeleteCompleted, Sub(sender, callerParameters, url, file) deleted.Add(url)

                Assert.True(device.Synchronise(Nothing))
                Assert.Equal({"Mix", "one", "two"}, Directory.GetFiles(CStr(deviceFolder)).Select(Function(file) Path.GetFileNameWithoutExtension(file)).OrderBy(Function(name) name))
                Assert.Equal("removed.wav", deleted.Single().Filename)
            End Sub)
    End Sub

    ''' <summary>
    ''' Refusing the deletion prompt (as the transfer panel's Cancel does) ends the synchronisation
    ''' there: nothing is deleted, copied or written on the device.
    ''' </summary>
    <Fact>
    Public Sub ARefusedDeletionEndsTheSynchronisationBeforeAnythingIsWritten()
        WithADeviceHoldingAnUnmatchedFile(True,
            Sub(device, deviceFolder)
                AddHandler device.QueryFileDeletion, Sub(sender, callerParameters, e) e.Cancel()

                Assert.False(device.Synchronise(Nothing))
                Assert.Equal({"removed.wav"}, Directory.GetFiles(CStr(deviceFolder)).Select(AddressOf Path.GetFileName))
            End Sub)
    End Sub

    ''' <summary>
    ''' A synchronisation with nothing to copy or delete still reports its progress (0 of 0), which
    ''' the device's status (DeviceSettingsPanel) shows in place of "Synchronising...".
    ''' </summary>
    <Fact>
    Public Sub ASynchronisationWithNothingToDoReportsItsProgress()
        Dim device As New VirtualStorage(New FolderLocation(MusicBee.Win32.NativeIO.FromSystemPath(NewFolder("Walkman"))))
        Dim reported As New List(Of Integer)
        AddHandler device.SynchronisationProgressChanged, Sub(sender, callerParameters) reported.Add(sender.SyncProgressFileTotal)

        Assert.True(device.Synchronise(New List(Of MediaFile), Nothing))

        Assert.Equal({0}, reported)
    End Sub

    ''' <summary>
    ''' A device file that cannot be deleted (immutable here) is reported through the delete-failed
    ''' event, and the synchronisation does not report success.
    ''' </summary>
    <Fact>
    Public Sub AFileTheSynchronisationCannotDeleteIsReportedAsFailed()
        WithADeviceHoldingAnUnmatchedFile(False,
            Sub(device, deviceFolder)
                Dim failed As New List(Of Url)
                AddHandler device.FileDeleteFailed, Sub(sender, callerParameters, url, file, ex) failed.Add(url)
                Dim removed As String = Path.Combine(root, "Walkman", "removed.wav")
                Process.Start("chattr", "+i " & removed).WaitForExit()
                Try
                    Assert.False(device.Synchronise(Nothing))
                    Assert.Equal("removed.wav", failed.Single().Filename)
                Finally
                    Process.Start("chattr", "-i " & removed).WaitForExit()
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' A file deleted on a folder device whose settings name no playlist folder is deleted (the
    ''' playlists it is taken out of are those in the device's root, where a synchronisation writes them).
    ''' </summary>
    <Fact>
    Public Sub AFileOnAFolderDeviceWithNoPlaylistFolderIsDeleted()
        Dim deviceFolder As String = NewFolder("Walkman")
        Dim device As New VirtualStorage(New FolderLocation(MusicBee.Win32.NativeIO.FromSystemPath(deviceFolder)))
        Dim file As New MediaFile(New Url(MusicBee.Win32.NativeIO.FromSystemPath(WriteWav(deviceFolder, "one"))))

        device.DeleteFile(file, True)

        Assert.False(IO.File.Exists(Path.Combine(deviceFolder, "one.wav")))
    End Sub

    ''' <summary>DeviceSynchronise from a key names no device: with no device tab shown it does nothing.</summary>
    <Fact>
    Public Sub DeviceSynchroniseFromAKeyWithNoDeviceShownDoesNothing()
        MusicBeeApplication.Commands.Invoke(ApplicationCommand.DeviceSynchronise)
    End Sub

End Class

''' <summary>
''' The web services stand-in (stubs/WebServices) for a test class: started with a state folder of
''' its own, its certificate authority trusted for the run (cert-sync --user, taken back at the
''' end) and the player's proxy setting (Net.ConnectionManager, and the audio engine's through
''' Player.SetProxy) pointed at it.
''' </summary>
Public Class WebServicesStandIn
    Implements IDisposable

    Public ReadOnly StateFolder As String = Path.Combine(Path.GetTempPath(), "WebServicesTests")
    Private ReadOnly standIn As Process
    Private ReadOnly trusted As New List(Of String)
    Private ReadOnly useProxy As Boolean = MusicBee.Net.ConnectionManager.UseProxy
    Private ReadOnly proxy As System.Net.WebProxy = MusicBee.Net.ConnectionManager.Proxy

    Public Sub New()
        If Directory.Exists(StateFolder) Then Directory.Delete(StateFolder, True)
        standIn = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" --port 0 --state ""{1}""", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WebServices.exe"), StateFolder)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim listening As String = standIn.StandardOutput.ReadLine()
        Dim output As New Threading.Thread(Sub() standIn.StandardOutput.ReadToEnd()) With {.IsBackground = True}
        output.Start()
        Dim trustFolders As String() = {"new-certs", "certs"}.Select(Function(store) Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", store, "Trust")).ToArray()
        Dim before As String() = trustFolders.Where(AddressOf Directory.Exists).SelectMany(AddressOf Directory.GetFiles).ToArray()
        Process.Start(New ProcessStartInfo("cert-sync", "--quiet --user """ & Path.Combine(StateFolder, "ca.crt") & """") With {.UseShellExecute = False}).WaitForExit()
        trusted.AddRange(trustFolders.Where(AddressOf Directory.Exists).SelectMany(AddressOf Directory.GetFiles).Except(before))
        MusicBee.Net.ConnectionManager.UseProxy = True
        MusicBee.Net.ConnectionManager.Proxy = New System.Net.WebProxy("http://" & listening.Substring(listening.LastIndexOf(" "c) + 1))
        Player.SetProxy(MusicBee.Net.ConnectionManager.Proxy)
    End Sub

    ''' <summary>What the stand-in keeps of the Last.fm user (loved, scrobbles): one line each.</summary>
    Public Function Kept(name As String) As String()
        Dim filePath As String = Path.Combine(StateFolder, "lastfm", "listener", name & ".tsv")
        Return If(IO.File.Exists(filePath), IO.File.ReadAllLines(filePath), New String() {})
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        MusicBee.Net.ConnectionManager.UseProxy = useProxy
        MusicBee.Net.ConnectionManager.Proxy = proxy
        Bass.BASS_SetConfigPtr(Bass.BASSConfig.BASS_CONFIG_NET_PROXY, IntPtr.Zero)
        standIn.Kill()
        For Each filePath As String In trusted
            IO.File.Delete(filePath)
        Next
    End Sub
End Class

''' <summary>
''' The web jobs through the player's own web-service classes, answered by the web services
''' stand-in through the proxy setting: Last.fm login, scrobble, love and loved-tracks sync, lyrics,
''' an artist picture, the podcast directory search and a radio station of a WAV url.
''' </summary>
<Collection("Library")>
Public Class WebServicesTests
    Implements IClassFixture(Of WebServicesStandIn)

    Private Const user As String = "listener", password As String = "stand-in-password"
    Private ReadOnly standIn As WebServicesStandIn

    Public Sub New(standIn As WebServicesStandIn)
        Me.standIn = standIn
    End Sub

    Private Shared Function Song(artist As String, title As String) As MediaFile
        Dim file As New MediaFile()
        file(TagCode.Artist) = artist
        file(TagCode.Title) = title
        Return file
    End Function

    Private Shared Function WaitFor(condition As Func(Of Boolean)) As Boolean
        Dim deadline As Date = Date.UtcNow.AddSeconds(20)
        Do Until condition()
            If Date.UtcNow > deadline Then Return False
            Threading.Thread.Sleep(100)
        Loop
        Return True
    End Function

    <Fact>
    Public Sub LoggingInToLastFmOpensASessionForTheUsersPassword()
        Assert.Equal(WebServiceLoginStatus.Success, WebServices.LastFm.Login(user, password))
        Assert.Equal(WebServiceLoginStatus.InvalidUsernamePassword, WebServices.LastFm.Login(user, "not the password"))
    End Sub

    ''' <summary>A WAV file of the stand-in's data tagged with artist and title, the love flag as given, in a library of its own.</summary>
    Private Function OpenLibraryOf(ParamArray tracks As String()()) As List(Of MediaFile)
        Dim musicFolder As String = Path.Combine(standIn.StateFolder, "music")
        If Directory.Exists(musicFolder) Then Directory.Delete(musicFolder, True)
        Directory.CreateDirectory(musicFolder)
        Using stream As New FileStream(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Configuration.xml"), FileMode.Open, FileAccess.Read)
            Dim reader As New XmlStreamReader(stream)
            Do Until reader.EndOfStream OrElse reader.GetNextElement().Id = "SupportedFiles"
            Loop
            Media.File.LoadSupportedCodecs(reader)
        End Using
        For Each track As String() In tracks
            Dim filePath As String = Path.Combine(musicFolder, track(1) & ".wav")
            IO.File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WebServicesData", "files", "radio.example", "morning-tones.wav"), filePath)
            Dim file As MediaFile = Song(track(0), track(1))
            file.Url = New Url(filePath)
            Media.File.SaveFile(file, Nothing)
        Next
        Library.OpenLibrary(New FolderLocation(Path.Combine(standIn.StateFolder, "library")))
        Library.Import.ImportFiles(Library.Import.GetAssessment(New List(Of FolderLocation) From {New FolderLocation(musicFolder)}, False, False, False, Nothing, False, Nothing))
        Dim files As List(Of MediaFile) = FileManager.GetLibraryFiles(MediaCategory.Music, False)
        For Each track As String() In tracks
            files.Single(Function(f) f(TagCode.Title) = track(1))(TagCode.RatingLoveBan) = track(2)
        Next
        Return files
    End Function

    <Fact>
    Public Sub APlayedTrackIsScrobbledToLastFm()
        Dim played As MediaFile = OpenLibraryOf({"Nora Field", "Morning Light", ""})(0)
        Dim scrobbleLog As Url = WebServices.LastFm.ScrobbleLogUrl
        WebServices.LastFm.ScrobbleLogUrl = New Url(Path.Combine(standIn.StateFolder, "LastFmScrobble.log"))
        WebServices.LastFm.SaveConnectionDetails(user, password)
        Settings.PlayerSettings.Scrobbling.ScrobbleEnabled = True
        Try
            PlayManager.UpdatePlayCounter(played, False)
            Assert.True(WaitFor(Function() standIn.Kept("scrobbles").Any(Function(line) line.Contains(vbTab & "Nora Field" & vbTab & "Morning Light" & vbTab))))
            Assert.True(WaitFor(Function() Not IO.File.Exists(CStr(WebServices.LastFm.ScrobbleLogUrl))), "the sent play stayed in the scrobble log")
        Finally
            Settings.PlayerSettings.Scrobbling.ScrobbleEnabled = False
            WebServices.LastFm.ScrobbleLogUrl = scrobbleLog
        End Try
    End Sub

    ''' <summary>A love reaches Last.fm, and the loved-tracks sync ticks it in the library and unticks a track that Last.fm has no love for.</summary>
    <Fact>
    Public Sub ALovedTrackIsTickedInTheLibraryByTheLovedTracksSync()
        Dim libraryFiles As List(Of MediaFile) = OpenLibraryOf({"Nora Field", "Morning Light", ""}, {"The Lanterns", "Neon Rain", "L"})
        WebServices.LastFm.SaveConnectionDetails(user, password)

        WebServices.LastFm.SetRating("Nora Field", "Morning Light", LastFmRating.Love, False)
        Dim changed As List(Of MediaFile) = WebServices.LastFm.SynchroniseLovedTracks(user)

        Assert.Single(standIn.Kept("loved"))
        Assert.Equal(2, changed.Count)
        Assert.Equal("L", libraryFiles.Single(Function(f) f(TagCode.Title) = "Morning Light")(TagCode.RatingLoveBan))
        Assert.Equal("", libraryFiles.Single(Function(f) f(TagCode.Title) = "Neon Rain")(TagCode.RatingLoveBan))
        FileManager.FlushCache()
    End Sub

    ''' <summary>Love on a banned track loves it: the flag becomes "L", and Last.fm has the love and no longer the ban.</summary>
    <Fact>
    Public Sub LovingABannedTrackLovesIt()
        Dim banned As MediaFile = OpenLibraryOf({"Tomas Reyes", "Dust", "B"})(0)
        WebServices.LastFm.SaveConnectionDetails(user, password)
        WebServices.LastFm.SetRating("Tomas Reyes", "Dust", LastFmRating.Ban, False)
        Dim applicationData As FolderLocation = Settings.EnvironmentSettings.ApplicationDataPath, guiThread As Integer = MusicBeeApplication.GuiThreadId
        Settings.EnvironmentSettings.ApplicationDataPath = New FolderLocation(Path.GetTempPath())
        MusicBeeApplication.GuiThreadId = Threading.Thread.CurrentThread.ManagedThreadId
        Try
            MusicBeeApplication.Commands.SetLoveBanStatus({banned}, True)

            Assert.Equal("L", banned(TagCode.RatingLoveBan))
            Assert.Contains(standIn.Kept("loved"), Function(line) line.EndsWith(vbTab & "Tomas Reyes" & vbTab & "Dust"))
            Assert.DoesNotContain(standIn.Kept("banned"), Function(line) line.EndsWith(vbTab & "Tomas Reyes" & vbTab & "Dust"))
        Finally
            ' A second love takes it back, off the library and off Last.fm.
            MusicBeeApplication.Commands.SetLoveBanStatus({banned}, True)
            Settings.EnvironmentSettings.ApplicationDataPath = applicationData
            MusicBeeApplication.GuiThreadId = guiThread
            FileManager.FlushCache()
        End Try
    End Sub

    <Fact>
    Public Sub LyricsComeFromTheFirstProviderThatHasThem()
        Dim providers As New List(Of WebHost) From {WebHost.LyricWiki, WebHost.ChartLyrics}
        Dim lyrics As LyricsInformation = WebServices.LyricsQuery.GetLyrics(Song("Nora Field", "Morning Light"), providers)
        Assert.Equal(WebHost.ChartLyrics, lyrics.Host)
        Assert.StartsWith("The kettle sings before the birds", lyrics.Text)
        Assert.Null(WebServices.LyricsQuery.GetLyrics(Song("Tomas Reyes", "Dust"), providers))
    End Sub

    ''' <summary>A track found on MusicBrainz carries its number on the release (what Auto-Tag by Track writes).</summary>
    <Fact>
    Public Sub ATrackFoundOnMusicBrainzCarriesItsTrackNumber()
        Dim found As List(Of WebServices.RequestResponse)() = WebServices.MetadataQuery.QueryMatchingTracks(WebHost.MusicBrainz, "The Lanterns", "Harbour Lights", "", Nothing)
        Assert.Equal("2", found(1).Single().Tags(TagCode.TrackNo))
    End Sub

    <Fact>
    Public Sub AnArtistPictureIsDownloaded()
        Dim picture As KeyValuePair(Of WebHost, BufferedData) = WebServices.ArtistProfileQuery.GetArtistThumbPicture("Nora Field")
        Assert.Equal(WebHost.FanArt, picture.Key)
        Using stream As New MemoryStream(picture.Value.Value, 0, picture.Value.Length), image As Image = Image.FromStream(stream)
            Assert.Equal(500, image.Width)
        End Using
    End Sub

    ''' <summary>The podcast directory's search (as its Search button runs it, on the window's thread here) lists the podcasts found with their feeds.</summary>
    <Fact>
    Public Sub APodcastDirectorySearchFindsAFeed()
        Dim guiThread As Integer = MusicBeeApplication.GuiThreadId
        MusicBeeApplication.GuiThreadId = Threading.Thread.CurrentThread.ManagedThreadId
        Try
            Using panel As New PodcastsDirectoryPanel()
                GetType(PodcastsDirectoryPanel).GetMethod("ExecuteSearch", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(panel, {"field recordings"})
                Dim results As ListBox = panel.Controls.OfType(Of ListBox)().Single()
                Assert.Equal(New Object() {"Field Recordings Weekly"}, results.Items.Cast(Of Object)().ToArray())
                Dim feeds = DirectCast(GetType(PodcastsDirectoryPanel).GetField("feeds", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(panel), List(Of KeyValuePair(Of String, Url)))
                Assert.Equal("http://podcasts.example/field-recordings.xml", CStr(feeds.Single().Value))
            End Using
        Finally
            MusicBeeApplication.GuiThreadId = guiThread
        End Try
    End Sub

    ''' <summary>A station of a WAV url, opened as Open Stream URL opens it, plays through the audio engine (which reads it through its proxy setting).</summary>
    <Fact>
    Public Sub ARadioStationOfAWavUrlPlays()
        If Not Player.IsInitialised Then
            Dim applicationData As FolderLocation = Settings.EnvironmentSettings.ApplicationDataPath
            Settings.EnvironmentSettings.ApplicationDataPath = New FolderLocation(Path.GetTempPath())
            Settings.PlayerSettings.Load(New Settings.ApplicationSettings("", False, Nothing))
            Settings.PlayerSettings.Output.Api = DeviceOutputApi.DirectSound
            MusicBeeApplication.PlayerReady.Set()
            Player.Initialise(IntPtr.Zero)
            Settings.EnvironmentSettings.ApplicationDataPath = applicationData
        End If
        Dim station As MediaFile = FileManager.GetFile(New Url("http://radio.example/morning-tones.wav"))
        Dim started As New Threading.ManualResetEvent(False)
        Dim onStarted As PlayManager.PlayStartedEventHandler = Sub(file) If file.Url = station.Url Then started.Set()
        AddHandler PlayManager.PlayStarted, onStarted
        Try
            PlayManager.PlayFilesNow({station}, New ContentLocation())
            Assert.True(started.WaitOne(20000), "the station did not start")
            Assert.Equal(PlayState.Playing, Player.PlayState)
            ' A live stream has no length: the station keeps its own duration (a saved station's -1 keeps it a station).
            Assert.Equal(station.Duration.MilliSeconds, Player.CurrentMedia.Duration.MilliSeconds)
        Finally
            RemoveHandler PlayManager.PlayStarted, onStarted
            PlayManager.Stop(0)
        End Try
    End Sub

    ''' <summary>Subscribing to a feed downloads its episode through the download queue: the podcasts list holds the downloaded episode once.</summary>
    <Fact>
    Public Sub ASubscribedFeedsEpisodeIsDownloadedAndListedOnce()
        Dim applicationData As FolderLocation = Settings.EnvironmentSettings.ApplicationDataPath, devices As List(Of Storage) = Settings.StorageSettings.DeviceConfiguration
        Settings.EnvironmentSettings.ApplicationDataPath = New FolderLocation(standIn.StateFolder)
        Settings.StorageSettings.DeviceConfiguration = New List(Of Storage)
        Try
            Library.OpenLibrary(New FolderLocation(Path.Combine(standIn.StateFolder, "podcasts")))
            SubscriptionManager.LoadSubscriptions()
            Assert.True(SubscriptionManager.Subscribe(New Url("feed://podcasts.example/field-recordings.xml")))
            Assert.True(WaitFor(Function() FileManager.GetLibraryFiles(MediaCategory.Podcast, False).Any(Function(f) f.Url.Scheme = UrlScheme.File)), "the episode was not downloaded")
            Threading.Thread.Sleep(200)
            Dim episode As MediaFile = Assert.Single(FileManager.GetLibraryFiles(MediaCategory.Podcast, False))
            Assert.True(IO.File.Exists(Win32.NativeIO.ToSystemPath(CStr(episode.Url))))
        Finally
            Settings.EnvironmentSettings.ApplicationDataPath = applicationData
            Settings.StorageSettings.DeviceConfiguration = devices
        End Try
    End Sub

    ''' <summary>A download still pending when the player closed (its entry in Downloads.dat, as the queue saves it) goes on when the queue starts again, and reaches its target.</summary>
    <Fact>
    Public Sub ADownloadPendingAtCloseCompletesAtTheNextStart()
        Dim applicationData As FolderLocation = Settings.EnvironmentSettings.ApplicationDataPath, devices As List(Of Storage) = Settings.StorageSettings.DeviceConfiguration
        Settings.EnvironmentSettings.ApplicationDataPath = New FolderLocation(standIn.StateFolder)
        Settings.StorageSettings.DeviceConfiguration = New List(Of Storage)
        Dim target As String = Path.Combine(standIn.StateFolder, "downloaded", "morning-tones.wav")
        IO.File.WriteAllLines(Path.Combine(standIn.StateFolder, "Downloads.dat"), {Now.ToString(), "#" & CStr(Library.RootFolderPath), "http://radio.example/morning-tones.wav",
            Win32.NativeIO.FromSystemPath(Path.Combine(standIn.StateFolder, "Downloads", "morning-tones.wav")), Win32.NativeIO.FromSystemPath(target), CStr(CInt(DownloadTargetContentType.Folder)), CStr(CInt(DownloadCategory.WebDownload)), "0", "Download"})
        Try
            DownloadManager.Initialise()
            Assert.True(WaitFor(Function() IO.File.Exists(target)), "the download did not complete")
        Finally
            Settings.EnvironmentSettings.ApplicationDataPath = applicationData
            Settings.StorageSettings.DeviceConfiguration = devices
        End Try
    End Sub

    ''' <summary>The concerts step of the status check that starts with the main window: the library's artists that the concerts service has on tour are marked.</summary>
    <Fact>
    Public Sub TheStartupConcertsCheckMarksTouringArtists()
        Dim files As List(Of MediaFile) = OpenLibraryOf({"Nora Field", "Morning Light", ""}, {"Tomas Reyes", "Dust", ""})
        Dim applicationData As FolderLocation = Settings.EnvironmentSettings.ApplicationDataPath
        Settings.EnvironmentSettings.ApplicationDataPath = New FolderLocation(standIn.StateFolder)
        Settings.ServicesConfiguration.Concerts.RefreshCache = True
        WebServices.Concerts.ChangeLocation("24426")
        Try
            Assert.True(ConcertsHelper.SetTouringArtists())
            Assert.True(files.Single(Function(f) f(TagCode.Artist) = "Nora Field").IsArtistTouring)
            Assert.False(files.Single(Function(f) f(TagCode.Artist) = "Tomas Reyes").IsArtistTouring)
        Finally
            Settings.ServicesConfiguration.Concerts.RefreshCache = False
            Settings.EnvironmentSettings.ApplicationDataPath = applicationData
        End Try
    End Sub

    ''' <summary>A touring check that changes no file's flag (the library already marks the artist) still takes the service's website for the artist, not the one the last check's cache file kept.</summary>
    <Fact>
    Public Sub ATouringCheckThatChangesNoFlagStillUpdatesTheArtistsWebsite()
        Dim nora As MediaFile = OpenLibraryOf({"Nora Field", "Morning Light", ""})(0)
        nora.IsArtistTouring = True
        Dim applicationData As FolderLocation = Settings.EnvironmentSettings.ApplicationDataPath
        Settings.EnvironmentSettings.ApplicationDataPath = New FolderLocation(standIn.StateFolder)
        Settings.ServicesConfiguration.Concerts.RefreshCache = True
        WebServices.Concerts.ChangeLocation("24426")
        Using writer As New BinaryWriter(IO.File.Create(Path.Combine(standIn.StateFolder, "SongkickArtists.dat")))
            writer.Write("Nora Field")
            writer.Write("http://www.songkick.com/artists/old-page?a=1")
            writer.Write(String.Empty)
        End Using
        Try
            ConcertsHelper.Initialise()
            Assert.False(ConcertsHelper.SetTouringArtists())
            Assert.Contains("utm_source=stand-in", CStr(ConcertsHelper.GetArtistWebsiteUrl("Nora Field")))
        Finally
            Settings.ServicesConfiguration.Concerts.RefreshCache = False
            Settings.EnvironmentSettings.ApplicationDataPath = applicationData
        End Try
    End Sub

    ''' <summary>The artist biography comes from Last.fm and is kept in the artist data cache.</summary>
    <Fact>
    Public Sub AnArtistBiographyIsRetrievedAndCached()
        Dim cached As String = Win32.NativeIO.ToSystemPath(CStr(FileLocation.BuildUrl(ResourceCacheManager.ArtistDataCachePath, "Nora Field.bio.dat")))
        If IO.File.Exists(cached) Then IO.File.Delete(cached)
        Assert.StartsWith("Nora Field is a folk singer", ArtistManager.Biography.RetrieveText("Nora Field"))
        Assert.True(IO.File.Exists(cached))
    End Sub

    ''' <summary>Web: Open Link [1] opens the selected file's page of the first custom web link in the desktop's browser.</summary>
    <Fact>
    Public Sub TheOpenLinkCommandOpensTheCustomWebLinkOfTheSelectedFile()
        Dim opener As String = Path.Combine(standIn.StateFolder, "bin")
        Directory.CreateDirectory(opener)
        IO.File.WriteAllText(Path.Combine(opener, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" > """ & Path.Combine(opener, "opened") & """" & vbLf)
        Process.Start("chmod", "+x """ & Path.Combine(opener, "xdg-open") & """").WaitForExit()
        Dim searchPath As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", opener & ":" & searchPath)
        Dim linkName As String = Settings.EnvironmentConfiguration.Internet.CustomWebLinkName(0), link As String = Settings.EnvironmentConfiguration.Internet.CustomWebLink(0)
        Settings.EnvironmentConfiguration.Internet.CustomWebLinkName(0) = "Artist page"
        Settings.EnvironmentConfiguration.Internet.CustomWebLink(0) = "http://links.example/<Artist>"
        Try
            MusicBeeApplication.Commands.Invoke(ApplicationCommand.WebOpenLink0SelectedFile + 1, Nothing, {Song("Nora Field", "Morning Light")})
            Assert.True(WaitFor(Function() IO.File.Exists(Path.Combine(opener, "opened"))), "no browser was opened")
            Assert.Equal("http://links.example/Nora%20Field", IO.File.ReadAllText(Path.Combine(opener, "opened")).Trim())
        Finally
            Environment.SetEnvironmentVariable("PATH", searchPath)
            Settings.EnvironmentConfiguration.Internet.CustomWebLinkName(0) = linkName
            Settings.EnvironmentConfiguration.Internet.CustomWebLink(0) = link
        End Try
    End Sub

    ''' <summary>Find Similar's filter: the library's tracks by the artists that Last.fm gives as similar to the artist (the artist among them).</summary>
    <Fact>
    Public Sub TheSimilarArtistsFilterFindsTheLibrarysSimilarArtists()
        OpenLibraryOf({"Nora Field", "Morning Light", ""}, {"The Lanterns", "Neon Rain", ""}, {"Someone Else", "Other Song", ""})
        Dim similar As New List(Of String)(ArtistManager.Recommendations.GetSimilarArtists("The Lanterns", 0.5))
        Dim found As List(Of MediaFile) = Library.GetFiles(New Query(New QueryCondition(TagCode.ArtistsWithArtistRole, QueryComparisonType.IsIn, similar)), False)
        Assert.Equal({"Morning Light", "Neon Rain"}, found.Select(Function(f) f(TagCode.Title)).OrderBy(Function(t) t).ToArray())
    End Sub

    ''' <summary>An artist named "..." has no name left for its similar-artists cache file once the dots are stripped: none is cached, and the look-up does not fail.</summary>
    <Fact>
    Public Sub AnArtistNamedOnlyWithDotsHasNoSimilarArtistsCached()
        Assert.False(ArtistManager.Recommendations.IsSimilarArtistsCached("..."))
    End Sub

    ''' <summary>Turning scrobbling on with no Last.fm account asks for the user name and password (answered here), logs in and keeps them.</summary>
    <Fact>
    Public Sub TurningScrobblingOnWithNoAccountAsksForItAndLogsIn()
        WebServices.LastFm.SaveConnectionDetails(Nothing, Nothing)
        Settings.PlayerSettings.Scrobbling.ScrobbleEnabled = False
        Dim answers As New Queue(Of String)({user, password})
        Using answerer As New Timer With {.Interval = 100}
            AddHandler answerer.Tick, Sub()
                                          For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Text = "last.fm").ToArray()
                                              box.Controls.OfType(Of TextBox)().Single().Text = answers.Dequeue()
                                              box.AcceptButton.PerformClick()
                                          Next
                                      End Sub
            answerer.Start()
            Try
                PlayManager.Scrobbling.ToggleScrobbleStatus(True)
            Finally
                answerer.Stop()
                Settings.PlayerSettings.Scrobbling.ScrobbleEnabled = False
            End Try
        End Using
        Assert.Equal(WebServiceLoginStatus.Success, PlayManager.Scrobbling.LoginStatus)
        Assert.Equal(user, WebServices.LastFm.Username)
        Assert.Equal(password, WebServices.LastFm.Password)
    End Sub

    ''' <summary>Editing a subscription, changing its username and password starts a new check; closing the editor unsaved (disposing it, as its Close button's caller does) leaves the subscription's episodes as they were.</summary>
    <Fact>
    Public Sub CancellingASubscriptionEditAfterACredentialsChangeKeepsItsEpisodes()
        Dim feed As New Subscription With {.Name = "Field Recordings Weekly", .Url = New Url("http://podcasts.example/field-recordings.xml")}
        feed.Episodes.Add(New PodcastEpisode(feed))
        ' The editor's checks go to a proxy that never answers, so they are still waiting when the
        ' editor aborts them, and no connection of the stand-in is left behind.
        Dim silent As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0), proxy As System.Net.WebProxy = MusicBee.Net.ConnectionManager.Proxy
        silent.Start()
        MusicBee.Net.ConnectionManager.Proxy = New System.Net.WebProxy("http://127.0.0.1:" & DirectCast(silent.LocalEndpoint, System.Net.IPEndPoint).Port)
        Try
            Using panel As New SubscriptionEditorPanel()
                panel.Load(feed)
                Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
                DirectCast(GetType(SubscriptionEditorPanel).GetField("username", flags).GetValue(panel), MusicBee.Controls.TextBox).Text = user
                DirectCast(GetType(SubscriptionEditorPanel).GetField("password", flags).GetValue(panel), MusicBee.Controls.TextBox).Text = password
                GetType(SubscriptionEditorPanel).GetMethod("InitiateUrlValidation", flags).Invoke(panel, Nothing)
            End Using
        Finally
            MusicBee.Net.ConnectionManager.Proxy = proxy
            silent.Stop()
        End Try
        Assert.Equal(1, feed.Episodes.Count)
    End Sub

    ''' <summary>The radio station editor's connect test of a WAV url: the engine opens it and gives the station's details.</summary>
    <Fact>
    Public Sub TheStationEditorConnectsToAWavUrl()
        Dim station As MediaFile = Player.GetStreamInformation(New Url("http://radio.example/morning-tones.wav"))
        Assert.NotNull(station)
        Assert.Equal(-1, station.Duration.MilliSeconds)
    End Sub

End Class
