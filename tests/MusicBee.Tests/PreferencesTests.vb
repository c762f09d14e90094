Imports System.IO
Imports System.Reflection
Imports Xunit
Imports MusicBee
Imports MusicBee.Settings

' Edit > Preferences: SystemConfigurationDialog shows a page per entry; Save has every opened page
' write its controls to the settings and raises ApplyChanges, where the host saves the settings
' file (UserConfiguration.SaveSettings) that the next start loads.
<Collection("Library")>
Public Class PreferencesTests
    Implements IDisposable

    Private ReadOnly dataFolder As String = Path.Combine(Path.GetTempPath(), "mbprefs" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(dataFolder)
        EnvironmentSettings.ApplicationDataPath = New FolderLocation(dataFolder)
        ' As Main does at a first start (no settings file) before any window opens.
        LoadSettingsFile(Url.Empty)
        Fonts.Initialise()
        Display.InitialiseMetrics()
        ' and with a (new, empty) library open.
        Media.Library.RootFolderPath = New FolderLocation(Path.Combine(dataFolder, "Library"))
        Media.Library.Settings.Load(Media.Library.RootFolderPath)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dataFolder, True)
    End Sub

    Private Shared Sub LoadSettingsFile(settingsUrl As Url)
        GetType(UserConfiguration).GetMethod("LoadSettingsFile", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, New Object() {settingsUrl, Nothing})
    End Sub

    Private Shared Function GetField(owner As Object, name As String) As Object
        Return owner.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(owner)
    End Function

    Private Shared Sub SaveSettingsFile(sender As Object, e As EventArgs)
        UserConfiguration.SaveSettings()
    End Sub

    <Fact>
    Public Sub SettingChangedOnAPageAndSavedIsReadBackAtTheNextStart()
        Using dialog As New SystemConfigurationDialog(System.Drawing.Point.Empty)
            ' The General page is opened with the dialog.
            Dim generalPage = CType(GetField(dialog, "panels"), Controls.SettingsPanel())(0)
            Assert.IsType(Of SystemConfigurationPanel1)(generalPage)
            CType(GetField(generalPage, "generalShowSplashScreen"), Controls.CheckBox).Checked = True
            AddHandler dialog.ApplyChanges, AddressOf SaveSettingsFile

            Dim saved = CBool(GetType(SystemConfigurationDialog).GetMethod("SaveSettings", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(dialog, Nothing))

            Assert.True(saved)
        End Using
        LoadSettingsFile(Url.Empty)
        Assert.False(GuiSettings.ShowSplashScreen)
        LoadSettingsFile(New Url(Path.Combine(dataFolder, "MusicBee3Settings.ini")))
        Assert.True(GuiSettings.ShowSplashScreen)
    End Sub

    ''' <summary>
    ''' The equaliser's band sliders span the pre-amp's +15 to -15 dB scale, so a preset's gains show
    ''' against the scale's labels.
    ''' </summary>
    <Fact>
    Public Sub TheEqualiserBandSlidersSpanThePreAmpScale()
        Directory.CreateDirectory(Media.EqualiserManager.SettingsFolderPath.ToString())
        Using owner As New Controls.Form(), panel As New EqualiserSettingsPanel(owner)
            Dim preAmp = CType(GetField(panel, "preAmp"), TrackBar)
            Assert.All(CType(GetField(panel, "bandValue"), TrackBar()), Sub(band) Assert.Equal(preAmp.Height, band.Height))
        End Using
    End Sub

    ''' <summary>
    ''' At a first start a band moved on the equaliser (Manual) is kept in Manual's bands, saved and
    ''' read back at the next start.
    ''' </summary>
    <Fact>
    Public Sub AManualBandMovedAtAFirstStartIsKeptAfterARestart()
        Directory.CreateDirectory(Media.EqualiserManager.SettingsFolderPath.ToString())
        Using owner As New Controls.Form(), panel As New EqualiserSettingsPanel(owner)
            Dim band = CType(GetField(panel, "bandValue"), TrackBar())(1)
            band.Value = 96
            panel.GetType().GetMethod("band_Scroll", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(panel, {band, EventArgs.Empty})
        End Using
        UserConfiguration.SaveSettings()
        LoadSettingsFile(New Url(Path.Combine(dataFolder, "MusicBee3Settings.ini")))
        Assert.Equal({0, 9.6F, 0, 0, 0, 0, 0, 0, 0, 0}, PlayerSettings.Dsp.ManualEqualiser.GainDb)
    End Sub

    ''' <summary>
    ''' A preset whose file lacks its [Equalizer] line is chosen in the list: it stays chosen, shown
    ''' flat, and the player goes on.
    ''' </summary>
    <Fact>
    Public Sub APresetFileWithoutItsHeaderIsShownFlat()
        Directory.CreateDirectory(Media.EqualiserManager.SettingsFolderPath.ToString())
        Dim preset As String = Path.Combine(Media.EqualiserManager.SettingsFolderPath.ToString(), "NoHeader.sde")
        File.WriteAllText(preset, "Left1=6.0" & Environment.NewLine & "Bands=10")
        Try
            Using owner As New Controls.Form(), panel As New EqualiserSettingsPanel(owner)
                Dim names = CType(GetField(panel, "equaliserName"), Controls.ComboBox)
                names.SelectedIndex = 2 + Media.EqualiserManager.GetEqualiserNames().IndexOf("NoHeader")
                Assert.Equal("NoHeader", names.Text)
                Assert.All(CType(GetField(panel, "bandValue"), TrackBar()), Sub(band) Assert.Equal(0, band.Value))
            End Using
        Finally
            File.Delete(preset)
        End Try
    End Sub

    ''' <summary>
    ''' A 15-band preset chosen while the equaliser shows 10 bands leaves Manual's stored bands as
    ''' they were.
    ''' </summary>
    <Fact>
    Public Sub APresetWithAnotherBandCountLeavesManualAsItWas()
        Directory.CreateDirectory(Media.EqualiserManager.SettingsFolderPath.ToString())
        Dim preset As String = Path.Combine(Media.EqualiserManager.SettingsFolderPath.ToString(), "Wide.sde")
        File.WriteAllText(preset, "[Equalizer]" & Environment.NewLine & "Left15=3.0")
        Try
            Using owner As New Controls.Form(), panel As New EqualiserSettingsPanel(owner)
                Dim manual = CType(PlayerSettings.Dsp.ManualEqualiser.GainDb.Clone(), Single())
                Dim names = CType(GetField(panel, "equaliserName"), Controls.ComboBox)
                names.SelectedIndex = 2 + Media.EqualiserManager.GetEqualiserNames().IndexOf("Wide")
                Assert.Equal(manual, PlayerSettings.Dsp.ManualEqualiser.GainDb)
            End Using
        Finally
            File.Delete(preset)
        End Try
    End Sub

    ''' <summary>
    ''' Preferences > Library > auto-organise: a music rule with a naming template, saved with the
    ''' library and read again at the next start, opens in the library organiser.
    ''' </summary>
    <Fact>
    Public Sub ASavedLibraryOrganisationRuleOpensInTheOrganiser()
        Media.Library.Organisation.MusicOrganisation = {New Media.FileOrganisation With {.Enabled = True, .FromRootFolderPath = New FolderLocation("\"), .FileNaming = New Media.FileNamingConvention("<Artist>\<Title>", True) With {.RootFolderPath = New FolderLocation("\Music\")}}}
        Media.Library.Settings.Save()
        Media.Library.Settings.Load(Media.Library.RootFolderPath)
        Using dialog As New FileOrganiserDialog(New System.Drawing.Point(Integer.MinValue, 0), FileOrganisationType.LibraryAutoOrganise)
            dialog.Load(New List(Of Media.MediaFile), False)
        End Using
    End Sub

    ''' <summary>
    ''' The organiser's rows are sorted after an assessment: each row keeps its own file's action,
    ''' so what the organiser moves is what its row shows.
    ''' </summary>
    <Fact>
    Public Sub OrganiserRowsKeepTheirActionsWhenSorted()
        Media.Library.Organisation.MusicOrganisation = {New Media.FileOrganisation With {.Enabled = True, .FromRootFolderPath = New FolderLocation("\"), .FileNaming = New Media.FileNamingConvention("<Artist>\<Title>", True) With {.RootFolderPath = New FolderLocation(Path.Combine(dataFolder, "Music"))}}}
        Media.Library.Settings.Save()
        Media.Library.Settings.Load(Media.Library.RootFolderPath)
        Dim files As New List(Of Media.MediaFile) From {New Media.MediaFile(New Url(Path.Combine(dataFolder, "b.wav"))), New Media.MediaFile(New Url(Path.Combine(dataFolder, "a.wav")))}
        Using dialog As New FileOrganiserDialog(New System.Drawing.Point(Integer.MinValue, 0), FileOrganisationType.LibraryAutoOrganise)
            dialog.Load(files, False)
            Dim panel As Object = GetField(dialog, "mainPanel")
            Assert.True(CType(GetField(panel, "assessmentThread"), Threading.Thread).Join(10000))
            Dim rows = CType(GetField(panel, "fileAssessments"), Array).Cast(Of Object)().Select(Function(row) row.GetType().GetField("File").GetValue(row))
            Dim actions = CType(GetField(panel, "fileReorganisationActions"), Array).Cast(Of Object)().Select(Function(action) action.GetType().GetField("File").GetValue(action))
            Assert.Equal(Path.Combine(dataFolder, "a.wav"), CType(rows.First(), Media.MediaFile).Url.ToString())
            Assert.Equal(rows, actions)
        End Using
    End Sub

    ''' <summary>
    ''' A library rule's naming exception ("except when Genre is Jazz") and the auto-sweep folder
    ''' that the organiser sets come back when the library's settings are read again.
    ''' </summary>
    <Fact>
    Public Sub ASavedRuleExceptionAndAutoSweepFolderComeBackWithTheLibrarySettings()
        Dim query As New Media.Query(New Media.QueryCondition(Media.TagCode.Genre, Media.QueryComparisonType.Is, "Jazz"))
        Dim naming As New Media.FileNamingConvention("<Artist>\<Title>", True) With {.RootFolderPath = New FolderLocation("\Music\"), .Exceptions = {New Media.FileNamingException(query, Media.NamingConvention.GetRules("<Album>\<Title>"), True)}}
        Media.Library.Organisation.MusicOrganisation = {New Media.FileOrganisation With {.Enabled = True, .FromRootFolderPath = New FolderLocation("\"), .FileNaming = naming}}
        Media.Library.Settings.FolderMonitor.AutoSweepFileNaming.RootFolderPath = New FolderLocation("\Sweep\")
        Media.Library.Settings.Save()
        Media.Library.Settings.Load(Media.Library.RootFolderPath)
        Dim exception As Media.FileNamingException = Media.Library.Organisation.MusicOrganisation(0).FileNaming.Exceptions.Single()
        Assert.Equal("<Album>\<Title>", exception.ToString())
        Assert.True(Media.Query.Equals(query, exception.Query))
        Assert.Equal("\Sweep\", CStr(Media.Library.Settings.FolderMonitor.AutoSweepFileNaming.RootFolderPath))
    End Sub

    ''' <summary>Preferences > Library > playlists: the library's playlist format (M3U) and the export folder come back at the next start, so the converted playlists stay listed.</summary>
    <Fact>
    Public Sub ThePlaylistFormatAndExportFolderComeBackWithTheLibrarySettings()
        Media.Library.Playlists.Format = Media.PlaylistFormat.M3u
        Media.Library.Playlists.ExportFolderPath = New FolderLocation("\Exported\")
        Try
            Media.Library.Settings.Save()
            Media.Library.Playlists.Format = Media.PlaylistFormat.Mbp
            Media.Library.Settings.Load(Media.Library.RootFolderPath)
            Assert.Equal(Media.PlaylistFormat.M3u, Media.Library.Playlists.Format)
            Assert.Equal("\Exported\", CStr(Media.Library.Playlists.ExportFolderPath))
        Finally
            Media.Library.Playlists.Format = Media.PlaylistFormat.Mbp
            Media.Library.Playlists.ExportFolderPath = Nothing
            Media.Library.Settings.Save()
        End Try
    End Sub

    ''' <summary>Preferences > Now Playing at a first start: one of the shuffle choices is ticked (the player shuffles randomly).</summary>
    <Fact>
    Public Sub TheNowPlayingPageShowsTheFirstStartShuffleChoice()
        Using dialog As New SystemConfigurationDialog(System.Drawing.Point.Empty), page As New SystemConfigurationPanel6(dialog)
            Assert.True(CType(GetField(page, "shuffleRandom"), Controls.RadioButton).Checked)
        End Using
    End Sub

    ''' <summary>Preferences > Now Playing at a first start: 'show popup for' gives the 4 seconds the page saves when the box holds no number.</summary>
    <Fact>
    Public Sub TheNowPlayingPageShowsTheFirstStartPopupDuration()
        Using dialog As New SystemConfigurationDialog(System.Drawing.Point.Empty), page As New SystemConfigurationPanel6(dialog)
            Assert.Equal(4.0, Double.Parse(CType(GetField(page, "popupDuration"), Controls.TextBox).Text))
        End Using
    End Sub

    ''' <summary>Preferences > Sorting/Grouping with a saved album grouping by track number, which the grouping boxes don't list: the box shows None, not the field listed after it.</summary>
    <Fact>
    Public Sub AnAlbumGroupingFieldTheBoxDoesNotListShowsNone()
        Dim field1 As Media.TagCode = AlbumGroupingOptions.Field1
        AlbumGroupingOptions.Field1 = Media.TagCode.TrackNo
        Try
            Using dialog As New SystemConfigurationDialog(System.Drawing.Point.Empty), page As New SystemConfigurationPanel10(dialog)
                Assert.Equal(Media.TagCode.None, CType(CType(GetField(page, "albumTrackGroupBy1"), Controls.ComboBox).SelectedItem, Media.Field).Code)
            End Using
        Finally
            AlbumGroupingOptions.Field1 = field1
        End Try
    End Sub

    ''' <summary>Preferences > Player: unticking 'minimise stutter' while 'load entire file' is ticked leaves the buffer slider disabled.</summary>
    <Fact>
    Public Sub UntickingMinimiseStutterDisablesTheBufferSlider()
        Using dialog As New SystemConfigurationDialog(System.Drawing.Point.Empty), page As New SystemConfigurationPanel5(dialog)
            CType(GetField(page, "playerMinimiseStutter"), Controls.CheckBox).Checked = True
            CType(GetField(page, "playerLoadFile"), Controls.CheckBox).Checked = True

            CType(GetField(page, "playerMinimiseStutter"), Controls.CheckBox).Checked = False

            Assert.False(CType(GetField(page, "playerBuffer"), Controls.Tracker).Enabled)
        End Using
    End Sub

    ''' <summary>Preferences > File Converters: unticking FLAC's lossyWAV box leaves its encoding parameters as they are (ticking it adds the 512 block size).</summary>
    <Fact>
    Public Sub UntickingLossyWavLeavesTheFlacParametersAlone()
        Dim lossyWav As String = Path.Combine(Win32.NativeIO.ToSystemPath(EnvironmentSettings.StartupPath), "lossyWAV.exe")
        File.WriteAllText(lossyWav, "")
        Try
            Using dialog As New SystemConfigurationDialog(System.Drawing.Point.Empty), page As New SystemConfigurationPanel14(dialog)
                Dim flac As Win32Control() = CType(GetField(page, "converterSettingControls"), Dictionary(Of Media.FileCodec, Win32Control()))(Media.FileCodec.Flac)
                CType(flac(0), Controls.CheckBox).Checked = True
                CType(flac(8), Controls.CheckBox).Checked = True
                flac(5).Text = "-8"

                CType(flac(8), Controls.CheckBox).Checked = False
                GetType(SystemConfigurationPanel14).GetMethod("converterLossyWav_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(page, {flac(8), EventArgs.Empty})

                Assert.Equal("-8", flac(5).Text)
            End Using
        Finally
            File.Delete(lossyWav)
        End Try
    End Sub

    ''' <summary>Preferences > CD Ripping with no CD drive: the drive settings (whose handlers edit the selected drive's entry) can't be changed.</summary>
    <Fact>
    Public Sub WithNoCdDriveTheDriveSettingsCannotBeChanged()
        Settings.RipSettings.TargetCodec = Media.FileCodec.Wave
        Using dialog As New SystemConfigurationDialog(System.Drawing.Point.Empty), page As New SystemConfigurationPanel12(dialog)
            Dim ripSettings As Object = GetField(page, "cdRipSettings")

            Assert.False(CType(GetField(ripSettings, "accurateRip"), Controls.CheckBox).Enabled)
            Assert.False(CType(GetField(ripSettings, "dontVerifyRip"), Controls.RadioButton).Enabled)
        End Using
    End Sub

    ''' <summary>
    ''' Preferences > CD Ripping: the destination inside the library folder (the default Ripped
    ''' Files) is shown relative to it, and leaving the box finds that folder.
    ''' </summary>
    <Fact>
    Public Sub LeavingARipDestinationShownInsideTheLibraryFindsTheFolder()
        Settings.RipSettings.TargetCodec = Media.FileCodec.Wave
        ' The library folder as the player holds it.
        Media.Library.RootFolderPath = New FolderLocation(Win32.NativeIO.FromSystemPath(Path.Combine(dataFolder, "Library")))
        Directory.CreateDirectory(Path.Combine(dataFolder, "Library", "Ripped Files"))
        Using dialog As New SystemConfigurationDialog(System.Drawing.Point.Empty), page As New SystemConfigurationPanel12(dialog)
            Dim ripSettings As Object = GetField(page, "cdRipSettings")
            Dim destination = CType(GetField(ripSettings, "destination"), Controls.TextBox)

            ripSettings.GetType().GetMethod("destination_Validating", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ripSettings, {destination, New System.ComponentModel.CancelEventArgs()})

            Assert.False(Path.IsPathRooted(destination.Text))
            Assert.Equal("", CType(GetField(ripSettings, "errorProvider"), Windows.Forms.ErrorProvider).GetError(destination))
        End Using
    End Sub

    ''' <summary>
    ''' Rip CD with two drives: a disc taken out of the drive that isn't selected leaves the selected
    ''' drive (whose disc is still in) selected.
    ''' </summary>
    <Fact>
    Public Sub ADiscRemovedFromTheOtherDriveKeepsTheSelectedDrive()
        Dim cdDrives = CType(GetType(Media.StorageManager).GetField("cdDrives", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), List(Of Media.CdStorage))
        Dim selectedDrive As New Media.CdStorage(New DriveInfo("/")), otherDrive As New Media.CdStorage(New DriveInfo("/"))
        cdDrives.AddRange({selectedDrive, otherDrive})
        Try
            Using dialog As New CdRipperDialog()
                dialog.Load(selectedDrive)
                Dim panel As Object = GetField(dialog, "mainPanel")

                panel.GetType().GetMethod("StorageManager_CdMediaStatusChange", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(panel, {New Media.CdMediaStatusChangeEventArgs(otherDrive, Media.CdMediaStatusChangeType.CdRemoved)})

                Assert.Same(selectedDrive, GetField(panel, "selectedCdDrive"))
            End Using
        Finally
            cdDrives.Remove(selectedDrive)
            cdDrives.Remove(otherDrive)
        End Try
    End Sub

    ''' <summary>Preferences > Player > on startup 'resume playback': the track playing at the last exit plays on at the next start.</summary>
    <Fact>
    Public Sub ResumePlaybackOnStartupPlaysTheTrackLeftPlaying()
        Dim file As Media.MediaFile = Media.Player.GetFileInformation(PlayerTests.WriteWav("resume", 5000))
        PlayerTests.StartPlayer()
        Try
            Media.PlayManager.PlayFiles(New Media.MediaFile() {file}, New ContentLocation(ContentType.Music))
            Threading.Thread.Sleep(300)
            Media.PlayManager.Close()
            Media.PlayManager.Stop(0)
            PlayerSettings.StartupEffectiveResumeMode = Media.PlaybackStartupMode.ResumePlayback

            Media.PlayManager.Initialise(IntPtr.Zero)

            Assert.Equal(Media.PlayState.Playing, Media.Player.PlayState)
        Finally
            Media.PlayManager.Stop(0)
            PlayerSettings.StartupEffectiveResumeMode = Media.PlaybackStartupMode.None
        End Try
    End Sub
End Class
