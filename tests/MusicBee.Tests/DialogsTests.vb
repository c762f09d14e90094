Imports System.IO
Imports System.Reflection
Imports MusicBee.Media
Imports Xunit

''' <summary>
''' The tag editor (TagEditorPanel) on a file of a library made in a temporary folder.
''' </summary>
<Collection("Library")>
Public Class DialogsTests
    Implements IDisposable

    Private Shared ReadOnly root As String = Path.Combine(Path.GetTempPath(), "DialogsTests")
    Private ReadOnly applicationData As FolderLocation = MusicBee.Settings.EnvironmentSettings.ApplicationDataPath

    Public Sub Dispose() Implements IDisposable.Dispose
        MusicBee.Settings.EnvironmentSettings.ApplicationDataPath = applicationData
    End Sub

    ''' <summary>Reads the supported files of the shipped Configuration.xml, as the start does.</summary>
    Friend Shared Sub LoadSupportedFiles()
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
    Friend Shared Function WriteWav(ByVal folder As String, ByVal name As String) As String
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
                writer.Write(CShort(0))
                writer.Write(CShort(0))
            Next
        End Using
        Return filePath
    End Function

    ''' <summary>
    ''' A title typed into the tag editor's title field and saved (PrepareForSave then Save, as the
    ''' editor's Save button does) is written to the file's tags and to the library.
    ''' </summary>
    <Fact>
    Public Sub TheTagEditorSavesAnEditedTitleToTheFileAndTheLibrary()
        LoadSupportedFiles()
        If Directory.Exists(root) Then Directory.Delete(root, True)
        Dim musicFolder As String = Path.Combine(root, "music")
        Dim song As New MediaFile(New Url(WriteWav(musicFolder, "song")))
        song(TagCode.Title) = "Old title"
        Media.File.SaveFile(song, Nothing)
        Library.OpenLibrary(New FolderLocation(Path.Combine(root, "library")))
        Library.Import.ImportFiles(Library.Import.GetAssessment(New List(Of FolderLocation) From {New FolderLocation(musicFolder)}, False, False, False, Nothing, False, Nothing))
        Dim files As List(Of MediaFile) = FileManager.GetLibraryFiles(MediaCategory.Music, False)
        Assert.Equal(1, files.Count)

        Fonts.Initialise()
        ' The application data folder as installed, with its Equaliser folder (where the equaliser
        ' list reads it: a test that ran before may have fixed that folder already).
        Dim applicationData As FolderLocation = MusicBee.Settings.EnvironmentSettings.ApplicationDataPath
        MusicBee.Settings.EnvironmentSettings.ApplicationDataPath = New FolderLocation(root)
        Directory.CreateDirectory(EqualiserManager.SettingsFolderPath.ToString())
        Using form As New Form()
            Dim panel As New TagEditorPanel(WindowDock.Floating) With {.Dock = DockStyle.Fill}
            form.Controls.Add(panel)
            form.Show()
            panel.Load(files, True)
            ' The user types into the title field.
            Dim titleField = DirectCast(GetType(TagEditorPanel).GetField("titleField", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(panel), MusicBee.Controls.TextBox)
            titleField.Focus()
            titleField.SelectAll()
            titleField.SelectedText = "New title"
            Assert.True(panel.PrepareForSave())
            Assert.True(panel.Save(False, False))
        End Using
        MusicBee.Settings.EnvironmentSettings.ApplicationDataPath = applicationData

        FileManager.FlushCache()
        Dim reread As New MediaFile(song.Url)
        Assert.Equal("New title", reread(TagCode.Title))
        Library.OpenLibrary(New FolderLocation(Path.Combine(root, "library")))
        Assert.Equal("New title", FileManager.GetLibraryFiles(MediaCategory.Music, False)(0)(TagCode.Title))
    End Sub

    ''' <summary>
    ''' A library made in a temporary folder from one song with a title and a comment; the
    ''' song as the library holds it.
    ''' </summary>
    Private Shared Function ImportSong(ByVal name As String) As MediaFile
        LoadSupportedFiles()
        If Directory.Exists(root) Then Directory.Delete(root, True)
        Dim musicFolder As String = Path.Combine(root, "music")
        Dim song As New MediaFile(New Url(WriteWav(musicFolder, name)))
        song(TagCode.Title) = "A title"
        song(TagCode.Comment) = "A comment"
        Media.File.SaveFile(song, Nothing)
        ' The application data folder is where the saves keep their temporary files.
        MusicBee.Settings.EnvironmentSettings.ApplicationDataPath = New FolderLocation(root)
        Library.OpenLibrary(New FolderLocation(Path.Combine(root, "library")))
        Library.Import.ImportFiles(Library.Import.GetAssessment(New List(Of FolderLocation) From {New FolderLocation(musicFolder)}, False, False, False, Nothing, False, Nothing))
        Return FileManager.GetLibraryFiles(MediaCategory.Music, False)(0)
    End Function

    ''' <summary>The tag names the file holds in its own format, once the background save has written them.</summary>
    Private Shared Function WaitForFileTags(ByVal url As Url, ByVal done As Func(Of List(Of String), Boolean), Optional ByVal format As TagFormat = TagFormat.None) As List(Of String)
        Dim names As List(Of String) = Nothing
        For i As Integer = 1 To 100
            ' A read that meets a write still in progress is tried again.
            Try
                names = Media.File.GetFileTags(url, format, False).ConvertAll(Function(pair) pair.Name)
                If done(names) Then Exit For
            Catch ex As IO.IOException
            End Try
            Threading.Thread.Sleep(100)
        Next
        Return names
    End Function

    ''' <summary>
    ''' Remove Tags with one tag ticked (Execute, as the dialog's button does) removes that tag
    ''' from the file and leaves the others.
    ''' </summary>
    <Fact>
    Public Sub TheTagRemoverRemovesTheTickedTagFromTheFile()
        Dim song As MediaFile = ImportSong("remover")
        Assert.Contains("COMM", WaitForFileTags(song.Url, Function(names) True))
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Using dialog As New TagRemoverDialog()
            GetType(TagRemoverDialog).GetField("files", flags).SetValue(dialog, New List(Of MediaFile) From {song})
            DirectCast(GetType(TagRemoverDialog).GetField("removeOne", flags).GetValue(dialog), MusicBee.Controls.RadioButton).Checked = True
            Dim removeTag = DirectCast(GetType(TagRemoverDialog).GetField("removeTag", flags).GetValue(dialog), MusicBee.Controls.ComboBox)
            removeTag.AddItems("COMM  (COMM)", "TIT2  (TIT2)")
            removeTag.Text = "COMM  (COMM)"
            GetType(TagRemoverDialog).GetMethod("actionButton_Click", flags).Invoke(dialog, New Object() {Nothing, EventArgs.Empty})
            Assert.Equal(1, dialog.UpdatedFileCount)
        End Using
        ' The dialog saves in the background: a read of the file meanwhile would make the save fail.
        FileManager.WaitForFileSave(song)
        Dim remaining As List(Of String) = WaitForFileTags(song.Url, Function(names) Not names.Contains("COMM"))
        Assert.DoesNotContain("COMM", remaining)
        Assert.Contains("TIT2", remaining)
    End Sub

    ''' <summary>
    ''' The tag inspector on a file lists the file's tags (title and comment), in a grid whose rows
    ''' area under the header is tall enough to show them.
    ''' </summary>
    <Fact>
    Public Sub TheTagInspectorListsTheFilesTagsInRowsThatShow()
        Dim song As MediaFile = ImportSong("inspector")
        Fonts.Initialise()
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Using dialog As New TagInspectorDialog()
            dialog.Load(song)
            Dim panel As Object = GetType(TagInspectorDialog).GetField("mainPanel", flags).GetValue(dialog)
            Dim tagGrid = DirectCast(GetType(TagInspectorPanel).GetField("tagGrid", flags).GetValue(panel), MusicBee.Controls.ListView)
            Assert.Equal(2, tagGrid.ItemCount)
            Assert.True(tagGrid.Controls(0).Height >= tagGrid.ItemCount * tagGrid.ItemHeight, "rows area " & tagGrid.Controls(0).Height)
        End Using
    End Sub

    ''' <summary>
    ''' A tag added in the tag inspector (+, name MOOD, value calm, Save) to a Wave file, whose tags
    ''' are an ID3 chunk, is written to the file as the ID3 user frame TXXX/MOOD.
    ''' </summary>
    <Fact>
    Public Sub ATagAddedInTheTagInspectorIsWrittenToAWaveFile()
        Dim song As MediaFile = ImportSong("added")
        Fonts.Initialise()
        ' The names the settings file holds (TagCustomTagNames), which the add dialog offers first.
        MusicBee.Settings.TaggingSettings.MetaData.CustomTagInspectorNames = New List(Of String)
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Using user As New Timer With {.Interval = 100}, dialog As New TagInspectorDialog()
            dialog.Load(song)
            Dim panel As Object = GetType(TagInspectorDialog).GetField("mainPanel", flags).GetValue(dialog)
            AddHandler user.Tick, Sub()
                                      For Each editor In Application.OpenForms.OfType(Of Form)().Where(Function(f) f.GetType().Name = "NewTagEditPanel").ToList()
                                          user.Stop()
                                          DirectCast(editor.GetType().GetField("nameSelector", flags).GetValue(editor), Control).Text = "MOOD"
                                          DirectCast(editor.GetType().GetField("value", flags).GetValue(editor), Control).Text = "calm"
                                          DirectCast(editor.GetType().GetField("actionButton", flags).GetValue(editor), MusicBee.Controls.Button).PerformClick()
                                      Next
                                  End Sub
            user.Start()
            GetType(TagInspectorPanel).GetMethod("addButton_Click", flags).Invoke(panel, {Nothing, EventArgs.Empty})
            Assert.True(CBool(GetType(TagInspectorPanel).GetMethod("SaveFiles", flags).Invoke(panel, Nothing)))
        End Using
        FileManager.WaitForFileSave(song)
        Assert.Contains("TXXX/MOOD", WaitForFileTags(song.Url, Function(names) names.Contains("TXXX/MOOD"), TagFormat.Id3V2))
    End Sub

    ''' <summary>
    ''' Volume analysis (the calculation behind Tools > Volume Analysis) measures a file's loudness
    ''' and writes it to the file's tags: a 1 kHz stereo sine at -20 dBFS is -20 LUFS, so its track
    ''' gain to the -18 LUFS reference is +2 dB and its peak 0.1.
    ''' </summary>
    <Fact>
    Public Sub VolumeAnalysisMeasuresTheTrackGainOfAFile()
        LoadSupportedFiles()
        Const rate As Integer = 8000
        Directory.CreateDirectory(root)
        Dim filePath As String = Path.Combine(root, "sine.wav")
        Using writer As New BinaryWriter(IO.File.Create(filePath))
            writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
            writer.Write(36 + rate * 3 * 4)
            writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            writer.Write(16)
            writer.Write(CShort(1))
            writer.Write(CShort(2))
            writer.Write(rate)
            writer.Write(rate * 4)
            writer.Write(CShort(4))
            writer.Write(CShort(16))
            writer.Write(Text.Encoding.ASCII.GetBytes("data"))
            writer.Write(rate * 3 * 4)
            For i As Integer = 0 To rate * 3 - 1
                Dim sample As Short = CShort(Math.Round(3276.7 * Math.Sin(2 * Math.PI * 1000 * i / rate)))
                writer.Write(sample)
                writer.Write(sample)
            Next
        End Using
        Media.File.ReplayGain.CalculateReplayGainValues(New List(Of MediaFile) From {New MediaFile(New Url(filePath))}, GainType.Track, 0, Nothing)
        Dim trackGain As GainInformation = Media.File.ReplayGain.GetReplayGainValues(New Url(filePath))(GainType.Track)
        Assert.Equal(2.0, trackGain.AdjustmentDb, 1)
        Assert.Equal(0.1, trackGain.PeakAmplitude, 2)
    End Sub

    ''' <summary>
    ''' Where the decimal mark is a comma, a small track gain still shows its two decimals, as the
    ''' tag editor and volume analysis show it.
    ''' </summary>
    <Fact>
    Public Sub ASmallGainShowsTwoDecimalsWhereTheDecimalMarkIsAComma()
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Assert.StartsWith("0,04 ", New GainInformation(0.04, 0.1).ToString())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    ''' <summary>
    ''' Volume Analysis with a read-only file unticked: Proceed neither asks about that file nor
    ''' makes it writable.
    ''' </summary>
    <Fact>
    Public Sub VolumeAnalysisLeavesAnUntickedReadOnlyFileAlone()
        LoadSupportedFiles()
        Dim folder As String = Path.Combine(root, "readonly")
        Dim filePath As String = Path.Combine(folder, "song.wav")
        If IO.File.Exists(filePath) Then IO.File.SetAttributes(filePath, FileAttributes.Normal)
        WriteWav(folder, "song")
        IO.File.SetAttributes(filePath, FileAttributes.ReadOnly)
        Fonts.Initialise()
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Dim prompted As Boolean = False
        Using user As New Timer With {.Interval = 100}, dialog As New VolumeAnalysisDialog()
            AddHandler user.Tick, Sub()
                                      For Each prompt As Form In Application.OpenForms.OfType(Of MusicBee.Controls.ConfirmationDialog)().ToArray()
                                          prompted = True
                                          prompt.Close()
                                      Next
                                  End Sub
            user.Start()
            dialog.Load(New List(Of MediaFile) From {New MediaFile(New Url(filePath))}, VolumeAdjustmentMode.None)
            dialog.Show()
            Dim panel As VolumeAnalysisPanel = dialog.Controls.OfType(Of VolumeAnalysisPanel)().Single()
            DirectCast(GetType(VolumeAnalysisPanel).GetField("filesChecked", flags).GetValue(panel), Boolean())(0) = False
            DirectCast(GetType(VolumeAnalysisPanel).GetField("actionButton", flags).GetValue(panel), MusicBee.Controls.Button).PerformClick()
        End Using
        Assert.False(prompted)
        Assert.Equal(FileAttributes.ReadOnly, IO.File.GetAttributes(filePath) And FileAttributes.ReadOnly)
        IO.File.SetAttributes(filePath, FileAttributes.Normal)
    End Sub

    ''' <summary>
    ''' The equaliser panel made without a parent window (its optional argument left out) opens,
    ''' and 15-band shows the 15 band labels up to 18KHz.
    ''' </summary>
    <Fact>
    Public Sub TheEqualiserPanelWithoutAParentWindowSwitchesTo15Bands()
        Fonts.Initialise()
        MusicBee.Settings.EnvironmentSettings.ApplicationDataPath = New FolderLocation(root)
        Directory.CreateDirectory(EqualiserManager.SettingsFolderPath.ToString())
        ' The player's settings as on a first start.
        MusicBee.Settings.PlayerSettings.Load(New MusicBee.Settings.ApplicationSettings("", False, Nothing))
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Using panel As New EqualiserSettingsPanel()
            DirectCast(GetType(EqualiserSettingsPanel).GetField("bandCount15", flags).GetValue(panel), MusicBee.Controls.RadioButton).Checked = True
            Assert.Equal("18KHz", DirectCast(GetType(EqualiserSettingsPanel).GetField("bandLabel", flags).GetValue(panel), MusicBee.Controls.Label())(14).Text)
        End Using
    End Sub

    ''' <summary>A library of one tagged WAV per artist, the title being the artist's first word.</summary>
    Private Shared Sub OpenLibraryOf(ParamArray artists As String())
        LoadSupportedFiles()
        If Directory.Exists(root) Then Directory.Delete(root, True)
        Dim musicFolder As String = Path.Combine(root, "music")
        For Each artist As String In artists
            Dim song As New MediaFile(New Url(WriteWav(musicFolder, artist)))
            song(TagCode.Artist) = artist
            song(TagCode.Title) = artist.Split(" "c)(0)
            Media.File.SaveFile(song, Nothing)
        Next
        Library.OpenLibrary(New FolderLocation(Path.Combine(root, "library")))
        Library.Import.ImportFiles(Library.Import.GetAssessment(New List(Of FolderLocation) From {New FolderLocation(musicFolder)}, False, False, False, Nothing, False, Nothing))
    End Sub

    Private Shared Function PanelField(Of T)(panel As SmartPlaylistEditorPanel, name As String) As T
        Return DirectCast(GetType(SmartPlaylistEditorPanel).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(panel), T)
    End Function

    ''' <summary>
    ''' Types value into the first rule (Artist Is, as a new rule starts) of the editor's panel and
    ''' clicks its action button (Save or Search).
    ''' </summary>
    Private Shared Sub SetFirstRuleAndClickAction(editor As SmartPlaylistEditor, value As String, name As String)
        editor.Show()
        Dim panel As SmartPlaylistEditorPanel = editor.Controls.OfType(Of SmartPlaylistEditorPanel)().Single()
        If name IsNot Nothing Then PanelField(Of MusicBee.Controls.TextBox)(panel, "nameField").Text = name
        Dim row As Object = PanelField(Of IList)(panel, "rows")(0)
        DirectCast(row.GetType().GetField("Value1").GetValue(row), MusicBee.Controls.TextBox).Text = value
        PanelField(Of MusicBee.Controls.Button)(panel, "actionButton").PerformClick()
        Assert.Equal(DialogResult.OK, editor.DialogResult)
    End Sub

    ''' <summary>
    ''' New Auto-Playlist creates an auto-playlist; named and given a rule in its rules editor and
    ''' saved, it is the library's file of that name (none stays under the first name) and selects
    ''' the library tracks that match the rule.
    ''' </summary>
    <Fact>
    Public Sub ANewAutoPlaylistSavedFromItsRulesEditorSelectsTheMatchingTracks()
        OpenLibraryOf("Alpha Band", "Beta Trio")
        Fonts.Initialise()
        Dim playlist As SmartPlaylist = Assert.IsType(Of SmartPlaylist)(MusicBeeMain.CreateNewPlaylist(PlaylistFormat.Smart, Nothing, Nothing, False))
        Dim firstUrl As Url = playlist.Url
        Using editor As New SmartPlaylistEditor(Point.Empty)
            editor.Load(playlist)
            SetFirstRuleAndClickAction(editor, "Beta Trio", "Jazz Mix")
        End Using
        Assert.False(IO.File.Exists(firstUrl))
        Dim saved As New SmartPlaylist(FileLocation.BuildUrl(Library.Playlists.RootFolderPath, "Jazz Mix.xautopf"))
        Assert.Equal({"Beta"}, saved.GetFiles().Select(Function(file) file(TagCode.Title)))
    End Sub

    ''' <summary>
    ''' The custom search's editor (the rules editor on a query) writes the rule into the query
    ''' when Search is clicked; as the list's filter it keeps the matching files.
    ''' </summary>
    <Fact>
    Public Sub TheCustomSearchEditorsRuleFiltersTheFiles()
        OpenLibraryOf("Alpha Band", "Beta Trio")
        Fonts.Initialise()
        Dim searchQuery As New Query()
        Using editor As New SmartPlaylistEditor(Point.Empty)
            editor.Load(searchQuery, "Custom Search", "Search", True)
            SetFirstRuleAndClickAction(editor, "Alpha Band", Nothing)
        End Using
        Dim files As List(Of MediaFile) = FileManager.GetLibraryFiles(MediaCategory.Music, False)
        Assert.Equal({"Alpha"}, FileManager.GetFiles(searchQuery, files).Select(Function(file) file(TagCode.Title)))
    End Sub

    ''' <summary>
    ''' New Playlist on a fresh library (no playlists folder yet), given the library's tracks,
    ''' saves the playlist's file, which lists those tracks.
    ''' </summary>
    <Fact>
    Public Sub ANewPlaylistOnAFreshLibrarySavesItsFileWithItsTracks()
        OpenLibraryOf("Alpha Band", "Beta Trio")
        Dim files As List(Of MediaFile) = FileManager.GetLibraryFiles(MediaCategory.Music, False)
        Dim playlist As PlaylistInfo = MusicBeeMain.CreateNewPlaylist(Library.Playlists.Format, Nothing, files, False)
        Assert.True(IO.File.Exists(playlist.Url))
        Dim saved As New PlaylistInfo(playlist.Url)
        Assert.Equal({"Alpha", "Beta"}, saved.GetFiles(SortOrder.None).Select(Function(file) file(TagCode.Title)).OrderBy(Function(title) title))
    End Sub

    ''' <summary>
    ''' The playlist editor's "Default" view is the layout None (-1); saving the playlist with it
    ''' (editor Save) keeps the playlist's file with its tracks.
    ''' </summary>
    <Fact>
    Public Sub APlaylistSavedWithTheDefaultViewKeepsItsTracks()
        OpenLibraryOf("Alpha Band", "Beta Trio")
        Dim files As List(Of MediaFile) = FileManager.GetLibraryFiles(MediaCategory.Music, False)
        Dim playlist As PlaylistInfo = MusicBeeMain.CreateNewPlaylist(PlaylistFormat.Mbp, Nothing, files, False)
        playlist.View = New ContentView(ContentLayout.None, Nothing)
        playlist.Save()
        Assert.Equal(2, New PlaylistInfo(playlist.Url).GetFiles(SortOrder.None).Count)
    End Sub

    ''' <summary>A playlist shown as album covers (its artwork grouped by album) opens in its editor with the view Albums.</summary>
    <Fact>
    Public Sub APlaylistShownAsAlbumCoversOpensInItsEditorAsAlbums()
        OpenLibraryOf("Alpha Band")
        Dim playlist As PlaylistInfo = MusicBeeMain.CreateNewPlaylist(PlaylistFormat.Mbp, Nothing, FileManager.GetLibraryFiles(MediaCategory.Music, False), False)
        playlist.View = New ContentView(ContentLayout.Artwork, Nothing)
        playlist.Save()
        Using panel As New PlaylistEditorPanel()
            panel.Load(New PlaylistInfo(playlist.Url), ContentLayout.None, {})
            Assert.Equal(1, DirectCast(GetType(PlaylistEditorPanel).GetField("view", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(panel), MusicBee.Controls.ComboBox).SelectedIndex)
        End Using
    End Sub

    ''' <summary>
    ''' Scan Folders with "include playlists" (the scanner's assessment and import, as its Proceed
    ''' runs them) turns an .m3u found in the folder into a library playlist with its tracks in the
    ''' file's order.
    ''' </summary>
    <Fact>
    Public Sub ScanningWithIncludePlaylistsImportsAnM3uInItsOrder()
        OpenLibraryOf("Alpha Band", "Beta Trio")
        Dim musicFolder As String = Path.Combine(root, "music")
        IO.File.WriteAllLines(Path.Combine(musicFolder, "Mix.m3u"), {"#EXTM3U", "Beta Trio.wav", "Alpha Band.wav"})
        Library.Import.ImportFiles(Library.Import.GetAssessment(New List(Of FolderLocation) From {New FolderLocation(musicFolder)}, True, False, False, Nothing, False, Nothing))
        Dim mix As PlaylistInfo = Library.Playlists.GetPlaylists().Single(Function(playlist) playlist.Name = "Mix")
        Assert.Equal({"Beta", "Alpha"}, mix.GetFiles(SortOrder.None).Select(Function(file) file(TagCode.Title)))
    End Sub

    ''' <summary>
    ''' The format converter's WAVE choice: the encoding profile that Configuration.xml gives WAVE,
    ''' encoded as the converter encodes (File.Encode), gives a WAV file with the source's samples.
    ''' </summary>
    <Fact>
    Public Sub TheFormatConverterEncodesAFileToWave()
        LoadSupportedFiles()
        MusicBee.Settings.EnvironmentConfiguration.EncodingPriority = Threading.ThreadPriority.Normal
        Dim source As String = WriteWav(Path.Combine(root, "convert"), "source")
        Dim samples As Byte() = IO.File.ReadAllBytes(source)
        For i As Integer = 44 To samples.Length - 1
            samples(i) = CByte(i Mod 251)
        Next
        IO.File.WriteAllBytes(source, samples)
        Dim target As String = Path.Combine(root, "convert", "converted.wav")
        Media.File.Encode(New MediaFile(New Url(source)), Media.File.GetProfile(FileCodec.Wave).EncodingProfiles(0), 0, 1.0, New Url(target))
        Assert.Equal(samples, IO.File.ReadAllBytes(target))
    End Sub

    ''' <summary>
    ''' A track of a cue sheet selected for editing stays the one file (so the tag editor offers
    ''' Edit Cuesheet), while the file holding the sheet gives its tracks; the sheet edited as the
    ''' cue sheet editor does is saved to the .cue file beside the audio file.
    ''' </summary>
    <Fact>
    Public Sub ACueSheetTrackIsEditedAloneAndItsEditedSheetIsSaved()
        LoadSupportedFiles()
        Dim folder As String = Path.Combine(root, "cue" & Guid.NewGuid().ToString("N"))
        Dim album As New MediaFile(New Url(WriteWav(folder, "album").Replace("/"c, "\"c)))
        Dim sheet As String = "FILE ""album.wav"" WAVE" & vbCrLf & "  TRACK 01 AUDIO" & vbCrLf & "    TITLE ""One""" & vbCrLf & "    INDEX 01 00:00:00" & vbCrLf & "  TRACK 02 AUDIO" & vbCrLf & "    TITLE ""Two""" & vbCrLf & "    INDEX 01 00:00:50"
        IO.File.WriteAllText(Path.Combine(folder, "album.cue"), sheet)
        album(TagCode.FileCueSheet) = ChrW(CueSheetType.External) & sheet
        Dim tracks As List(Of MediaFile) = CueSheetManager.GetSplitFiles(album)
        Assert.Equal(2, FileHelper.GetSplitFiles({album}).Count)
        Assert.Same(tracks(1), Assert.Single(FileHelper.GetSplitFiles({tracks(1)})))
        album(TagCode.FileCueSheet) = ChrW(CueSheetType.External) & sheet.Replace("Two", "Second")
        CueSheetManager.UpdateCueSheet(album)
        Assert.Equal(sheet.Replace("Two", "Second"), IO.File.ReadAllText(Path.Combine(folder, "album.cue")))
    End Sub

    ''' <summary>The cue sheet editor's warning names the first line it can't read, not a later one.</summary>
    <Fact>
    Public Sub TheCueSheetParserReportsTheFirstUnreadableLine()
        Assert.Equal("FOO one", New CueSheet().Parse("FOO one" & vbLf & "BAR two", New FolderLocation(root)))
    End Sub

    ''' <summary>A double-click on the start's library list with no library selected leaves the selector open.</summary>
    <Fact>
    Public Sub TheLibrarySelectorIgnoresADoubleClickWithNothingSelected()
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Using dialog As New LibrarySelectorDialog()
            Dim panel As Object = GetType(LibrarySelectorDialog).GetField("mainPanel", flags).GetValue(dialog)
            DirectCast(GetType(LibrarySelectorPanel).GetField("fileList", flags).GetValue(panel), MusicBee.Controls.ListView).SelectedIndex = -1
            GetType(LibrarySelectorPanel).GetMethod("fileList_DoubleClick", flags).Invoke(panel, New Object() {Nothing, EventArgs.Empty})
            Assert.Equal(DialogResult.None, dialog.DialogResult)
        End Using
    End Sub

    ''' <summary>
    ''' The genre mapping saved by the genre mapping editor (GenreCategories.Save) is read back by
    ''' the start's reading of Configuration.xml, so it lasts past a restart.
    ''' </summary>
    <Fact>
    Public Sub GenreMappingIsReadBackByTheNextStart()
        Dim configurationPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Configuration.xml")
        Dim shipped As Byte() = IO.File.ReadAllBytes(configurationPath)
        Try
            GenreCategories.Save(New Dictionary(Of String, String) From {{"Shoegaze", "Rock"}})
            MusicBee.Settings.EnvironmentSettings.DefaultGenreCategoryMapping.Clear()
            MusicBee.Settings.EnvironmentSettings.ApplicationDataPath = New FolderLocation(root)
            GetType(MusicBeeApplication).GetMethod("LoadConfigurationSettings", BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, Nothing)
            Assert.Equal({New KeyValuePair(Of String, String)("Shoegaze", "Rock")}, MusicBee.Settings.EnvironmentSettings.DefaultGenreCategoryMapping)
        Finally
            IO.File.WriteAllBytes(configurationPath, shipped)
            MusicBee.Settings.EnvironmentSettings.DefaultGenreCategoryMapping.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Remove Tags with "remove all tags" (Media.File.RemoveTags on the library's file) strips
    ''' the file and the library's copy of it, so the track list no longer shows the old tags.
    ''' </summary>
    <Fact>
    Public Sub RemovingAllTagsClearsTheLibrarysCopy()
        LoadSupportedFiles()
        Dim song As New MediaFile(New Url(WriteWav(Path.Combine(root, "remove"), "song")))
        song(TagCode.Album) = "Old album"
        Media.File.SaveFile(song, Nothing)
        Dim libraryCopy As New MediaFile(song.Url)
        Assert.Equal("Old album", libraryCopy(TagCode.Album))
        Media.File.RemoveTags(libraryCopy)
        Assert.Equal("", New MediaFile(song.Url).Tags(TagCode.Album))
        Assert.Equal("", libraryCopy(TagCode.Album))
    End Sub

    ''' <summary>
    ''' The artists the tag editor's artist splitter keeps (ArtistPeople, NUL-ended names with
    ''' their role marks) are saved to the file and read back from it.
    ''' </summary>
    <Fact>
    Public Sub TheSplitArtistsAreSavedToTheFileAndReadBack()
        LoadSupportedFiles()
        Dim song As New MediaFile(New Url(WriteWav(Path.Combine(root, "split"), "song")))
        Dim people As String = "Ann" & ChrW(0) & ChrW(ArtistRole.Guest) & "Bob" & ChrW(0)
        song(TagCode.Artist) = "Ann feat. Bob"
        song(TagCode.ArtistPeople) = people
        Media.File.SaveFile(song, Nothing)
        Dim reread As New MediaFile(song.Url)
        Assert.Equal("Ann feat. Bob", reread(TagCode.Artist))
        Assert.Equal(people, reread(TagCode.ArtistPeople))
    End Sub

    ''' <summary>Lyrics set on a file (Update Missing Lyrics, the tag editor) are saved to the file.</summary>
    <Fact>
    Public Sub LyricsSetOnAFileAreSavedToIt()
        LoadSupportedFiles()
        Dim song As New MediaFile(New Url(WriteWav(Path.Combine(root, "lyrics"), "song")))
        song(TagCode.Lyrics) = "Paper boats on the river"
        Media.File.SaveFile(song, Nothing)
        Assert.Equal("Paper boats on the river", Media.File.GetFileTags(song.Url, TagCode.Lyrics))
    End Sub

    ''' <summary>
    ''' Synchronised lyrics set on an MP3 (the tag editor's synchronised lyrics view, a lyrics
    ''' provider's timed lyrics) are saved to its ID3 tag and read back from it.
    ''' </summary>
    <Fact>
    Public Sub SynchronisedLyricsSetOnAnMp3AreSavedToIt()
        LoadSupportedFiles()
        Dim folder As String = Path.Combine(root, "synchronised")
        Directory.CreateDirectory(folder)
        ' Forty silent MPEG-1 Layer III frames (128 kbit/s, 44.1 kHz, 417 bytes each).
        Dim frame(416) As Byte
        frame(0) = &HFF : frame(1) = &HFB : frame(2) = &H90
        Using stream As FileStream = IO.File.Create(Path.Combine(folder, "song.mp3"))
            For i As Integer = 1 To 40 : stream.Write(frame, 0, frame.Length) : Next
        End Using
        Dim song As New MediaFile(New Url(Path.Combine(folder, "song.mp3")))
        song(TagCode.SynchronisedLyrics) = "[00:05.000]first line" & vbCrLf & "[00:10.500]second line"
        Media.File.SaveFile(song, Nothing)
        Assert.Equal("[00:05.000]first line" & Environment.NewLine & "[00:10.500]second line" & Environment.NewLine, Media.File.GetFileTags(song.Url, TagCode.SynchronisedLyrics))
    End Sub

    ''' <summary>
    ''' Synchronised lyrics with an offset and a line under two time tags (a chorus, as the lyrics
    ''' panel reads them) give the line at both times, each moved by the offset.
    ''' </summary>
    <Fact>
    Public Sub AnOffsetMovesEveryTimeOfARepeatedLyricsLine()
        Dim segments As LyricsSegment() = Lyrics.ParseLyrics("[offset:500]" & vbCrLf & "[00:10.00][00:20.00]chorus")
        Assert.Equal({9500, 19500}, segments.Select(Function(segment) segment.StartTime.MilliSeconds))
    End Sub

    ''' <summary>
    ''' The duplicates manager's ASX redirection file keeps the track's date added, an afternoon
    ''' time too, when it is read back.
    ''' </summary>
    <Fact>
    Public Sub AnAsxRedirectionFileKeepsAnAfternoonDateAdded()
        OpenLibraryOf("Alpha Band")
        Dim song As MediaFile = FileManager.GetLibraryFiles(MediaCategory.Music, False).Single()
        song.DateAdded = New Date(2024, 1, 2, 15, 30, 0)
        Dim asxUrl As Url = song.Url
        asxUrl.FilenameExtension = ".asx"
        Dim playlist As New PlaylistInfo(asxUrl, True, PlaylistFormat.Asx)
        playlist.Format = PlaylistFormat.AsxFile
        playlist.Save(New List(Of MediaFile) From {song})
        Assert.Equal(song.DateAdded, playlist.GetFiles().Single().DateAdded)
    End Sub

    ''' <summary>
    ''' The original album and the encoder, as the tag editor's Tags (2) and Properties pages set
    ''' them, are saved to the file and read back from it.
    ''' </summary>
    <Fact>
    Public Sub TheOriginalAlbumAndEncoderAreSavedToTheFileAndReadBack()
        LoadSupportedFiles()
        Dim song As New MediaFile(New Url(WriteWav(Path.Combine(root, "original"), "song")))
        song(TagCode.OriginalAlbum) = "Old album"
        song(TagCode.Encoder) = "An encoder"
        Media.File.SaveFile(song, Nothing)
        Dim reread As New MediaFile(song.Url)
        Assert.Equal("Old album", reread(TagCode.OriginalAlbum))
        Assert.Equal("An encoder", reread(TagCode.Encoder))
    End Sub

    ''' <summary>
    ''' Search and Replace over Any Field finds the text only in the fields that hold it: the
    ''' title, not the sort title computed from it.
    ''' </summary>
    <Fact>
    Public Sub SearchAndReplaceOverAnyFieldMatchesOnlyTheFieldsHoldingTheText()
        Dim song As MediaFile = ImportSong("replace")
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Using dialog As New TagSearchAndReplaceDialog()
            dialog.Load(New List(Of MediaFile) From {song})
            DirectCast(GetType(TagSearchAndReplaceDialog).GetField("searchFor", flags).GetValue(dialog), MusicBee.Controls.ComboBox).Text = "title"
            DirectCast(GetType(TagSearchAndReplaceDialog).GetField("replaceWith", flags).GetValue(dialog), MusicBee.Controls.ComboBox).Text = "name"
            GetType(TagSearchAndReplaceDialog).GetMethod("actionButton_Click", flags).Invoke(dialog, New Object() {Nothing, EventArgs.Empty})
            Dim changes = DirectCast(GetType(TagSearchAndReplaceDialog).GetField("replaceWithList", flags).GetValue(dialog), List(Of KeyValuePair(Of TagCode, String)))
            Assert.Equal({TagCode.Title}, changes.ConvertAll(Function(change) change.Key).ToArray())
        End Using
    End Sub

    ''' <summary>
    ''' Moving Search and Replace while it shows no results keeps the size saved for its results
    ''' view, so that view opens as tall as it was left, not as short as the search fields.
    ''' </summary>
    <Fact>
    Public Sub SearchAndReplaceMovedWithoutResultsKeepsTheResultsViewSize()
        Dim saved As Rectangle = MusicBee.Settings.DialogStateSettings.GetValue(Of Rectangle)("sRpl.Bounds")
        MusicBee.Settings.DialogStateSettings.SetValue("sRpl.Bounds", New Rectangle(100, 100, 700, 500))
        Try
            Using dialog As New TagSearchAndReplaceDialog()
                dialog.Show()
                dialog.Location = New Point(150, 120)
                Assert.Equal(New Size(700, 500), MusicBee.Settings.DialogStateSettings.GetValue(Of Rectangle)("sRpl.Bounds").Size)
            End Using
        Finally
            MusicBee.Settings.DialogStateSettings.SetValue("sRpl.Bounds", saved)
        End Try
    End Sub

    ''' <summary>
    ''' Edit Clicked Column on a key: the control that holds the focus (under Xvfb no form is
    ''' active) is the track list's grid, and the list is found from it.
    ''' </summary>
    <Fact>
    Public Sub EditClickedColumnFindsTheListFromItsFocusedGrid()
        Fonts.Initialise()
        Using form As New Form()
            Dim list As New MediaListView(PanelContainer.None, ControlClassId.Control) With {.Dock = DockStyle.Fill}
            form.Controls.Add(list)
            form.Show()
            Dim gridType As Type = GetType(MediaListView).GetNestedType("MediaListViewGrid", BindingFlags.NonPublic)
            Dim grid As Control = list.Controls.Cast(Of Control)().First(Function(c) gridType.IsInstanceOfType(c))
            grid.Focus()
            Application.DoEvents()
            Dim found As Control = Nothing
            Assert.True(MediaListView.TryGetParentControl(Win32.GetFocusedControl(), found))
            Assert.Same(list, found)
        End Using
    End Sub

    ''' <summary>
    ''' Edit Copy then Paste (the window's paste of ClipboardManager's files): the second file
    ''' gets the first file's tags, in the file itself.
    ''' </summary>
    <Fact>
    Public Sub PastedTagsOfTheCopiedFileAreSavedToTheOtherFile()
        OpenLibraryOf("Alpha Band", "Beta Trio")
        MusicBee.Settings.EnvironmentSettings.ApplicationDataPath = New FolderLocation(root)
        Dim files As List(Of MediaFile) = FileManager.GetLibraryFiles(MediaCategory.Music, False)
        Dim beta As MediaFile = files.Single(Function(file) file(TagCode.Title) = "Beta")
        Dim prompt As Boolean = MusicBee.Settings.GuiSettings.ConfirmationOptions.PromptPasteTags
        MusicBee.Settings.GuiSettings.ConfirmationOptions.PromptPasteTags = False
        Try
            ClipboardManager.Copy(ClipboardAction.Copy, ContentType.Music, files.Where(Function(file) file(TagCode.Title) = "Alpha").ToList())
            GetType(MusicBeeMain).GetMethod("PasteTags", BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, {New List(Of MediaFile) From {beta}})
        Finally
            MusicBee.Settings.GuiSettings.ConfirmationOptions.PromptPasteTags = prompt
            ClipboardManager.Clear()
        End Try
        ' The paste saves in the background, which reports back on this (the window's) thread.
        Dim reread As New MediaFile(beta.Url)
        For i As Integer = 1 To 100
            If reread(TagCode.Artist) = "Alpha Band" Then Exit For
            Application.DoEvents()
            Threading.Thread.Sleep(100)
            reread = New MediaFile(beta.Url)
        Next
        Assert.Equal("Alpha Band", reread(TagCode.Artist))
        Assert.Equal("Alpha", reread(TagCode.Title))
    End Sub

    ''' <summary>
    ''' Edit Toggle Mark No Lyrics sets the flag the lyrics search reads on the library's file.
    ''' </summary>
    <Fact>
    Public Sub MarkNoLyricsSetsTheFlagTheLyricsSearchReads()
        OpenLibraryOf("Alpha Band")
        MusicBee.Settings.EnvironmentSettings.ApplicationDataPath = New FolderLocation(root)
        Dim song As MediaFile = FileManager.GetLibraryFiles(MediaCategory.Music, False)(0)
        Assert.False(song.IsLyricsSearchDisabled)
        GetType(MusicBeeMain).GetMethod("ToggleMarkNoLyrics", BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, {New List(Of MediaFile) From {song}})
        FileManager.WaitForFileSave(song)
        Assert.True(FileManager.GetLibraryFiles(MediaCategory.Music, False)(0).IsLyricsSearchDisabled)
    End Sub

    ''' <summary>
    ''' Paste Artwork (the album view's menu) saves the picture as the album's artwork where the
    ''' settings say: here the album folder's Cover.jpg, which the library's file links to.
    ''' </summary>
    <Fact>
    Public Sub APastedAlbumPictureIsSavedWhereTheArtworkSettingsSay()
        Dim song As MediaFile = ImportSong("pasted")
        Dim locations As PictureLocations = MusicBee.Settings.TaggingSettings.Artwork.AlbumPictureLocations
        MusicBee.Settings.TaggingSettings.Artwork.AlbumPictureLocations = PictureLocations.LinkToOrganisedCopy
        Dim rules As FileNamingConvention = MusicBee.Settings.TaggingSettings.Artwork.NamingRules
        MusicBee.Settings.TaggingSettings.Artwork.NamingRules = New FileNamingConvention With {.Rules = {New NamingRule(CType(0, TagCode), "Cover.jpg")}}
        Dim charMapping As KeyValuePair(Of Char, String)() = MusicBee.Settings.EnvironmentConfiguration.CustomInvalidCharMapping
        MusicBee.Settings.EnvironmentConfiguration.CustomInvalidCharMapping = {}
        Dim cover As String = Path.Combine(root, "music", "Cover.jpg")
        Try
            GetType(MusicBeeMain).GetMethod("PasteAlbumPicture", BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, {New List(Of MediaFile) From {song}, SolidPicture(Color.Orange)})
            ' The save runs in the background (reading the settings), which reports back on this
            ' (the window's) thread.
            For i As Integer = 1 To 100
                If IO.File.Exists(cover) Then Exit For
                Application.DoEvents()
                Threading.Thread.Sleep(100)
            Next
        Finally
            MusicBee.Settings.TaggingSettings.Artwork.AlbumPictureLocations = locations
            MusicBee.Settings.TaggingSettings.Artwork.NamingRules = rules
            MusicBee.Settings.EnvironmentConfiguration.CustomInvalidCharMapping = charMapping
        End Try
        Assert.True(IO.File.Exists(cover))
        Assert.Equal(1, FileManager.GetLibraryFiles(MediaCategory.Music, False)(0).Artwork.Count)
    End Sub

    ''' <summary>
    ''' Paste Artist Picture saves the picture as the artist's own picture, the one the artist
    ''' thumbnails are drawn from.
    ''' </summary>
    <Fact>
    Public Sub APastedArtistPictureIsTheArtistsThumbnail()
        Dim song As MediaFile = ImportSong("artist")
        GetType(MusicBeeMain).GetMethod("PasteArtistPicture", BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, {"Gamma Choir", New List(Of MediaFile) From {song}, SolidPicture(Color.Lime)})
        Assert.True(ArtistManager.ThumbCache.IsUserPictureSaved("Gamma Choir"))
        Using thumb As Bitmap = ArtistManager.ThumbCache.GetPicture("Gamma Choir")
            Assert.Equal(Color.Lime.ToArgb(), thumb.GetPixel(thumb.Width \ 2, thumb.Height \ 2).ToArgb())
        End Using
    End Sub

    ''' <summary>
    ''' Copy in a picture's menu puts the picture on the clipboard, where Paste (Paste Artwork)
    ''' finds it and takes it.
    ''' </summary>
    <Fact>
    Public Sub ACopiedPictureIsThereToPaste()
        ClipboardManager.SetImage(SolidPicture(Color.Teal))
        Assert.True(ClipboardManager.ContainsImage)
        Assert.True(ClipboardManager.GetImageData().HasValue)
    End Sub

    ''' <summary>A picture of one colour, as a copied picture's data.</summary>
    Private Shared Function SolidPicture(ByVal colour As Color) As BufferedData
        Using image As New Bitmap(8, 8)
            Using g As Graphics = Graphics.FromImage(image)
                g.Clear(colour)
            End Using
            Return ImagingHelper.GetImageData(image, Imaging.ImageFormat.Png, Size.Empty)
        End Using
    End Function

    ''' <summary>
    ''' Auto-Tag by Track (update tags): the options Load adds make the window taller, and the
    ''' panel grows with it, so its buttons stay inside it.
    ''' </summary>
    <Fact>
    Public Sub AutoTagByTrackKeepsItsButtonsInsideThePanel()
        Dim song As MediaFile = ImportSong("autotag")
        Fonts.Initialise()
        Dim updateFields As List(Of TagCode) = MusicBee.Settings.DialogWindowConfiguration.AutoTag.UpdateFields
        MusicBee.Settings.DialogWindowConfiguration.AutoTag.UpdateFields = New List(Of TagCode)
        Using window As New TrackAutoTagger(Point.Empty, AutoTagMode.UpdateTags)
            window.Load(New List(Of MediaFile) From {song})
            MusicBee.Settings.DialogWindowConfiguration.AutoTag.UpdateFields = updateFields
            Dim panel As TrackAutoTaggerPanel = window.Controls.OfType(Of TrackAutoTaggerPanel)().Single()
            Dim closeButton = DirectCast(GetType(TrackAutoTaggerPanel).GetField("closeButton", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(panel), Control)
            Assert.True(panel.ClientRectangle.Contains(closeButton.Bounds), "panel " & panel.Height & ", button " & closeButton.Bounds.ToString())
        End Using
    End Sub

    ''' <summary>
    ''' The genres the start reads from the shipped Configuration.xml give a file its genre
    ''' category (the genre mapping editor lists them).
    ''' </summary>
    <Fact>
    Public Sub TheShippedGenresGiveAFileItsGenreCategory()
        Dim mapping As FieldInfo = GetType(GenreCategories).GetField("mappingValue", BindingFlags.Static Or BindingFlags.NonPublic)
        MusicBee.Settings.EnvironmentSettings.DefaultGenreCategoryMapping.Clear()
        mapping.SetValue(Nothing, Nothing)
        MusicBee.Settings.EnvironmentSettings.ApplicationDataPath = New FolderLocation(root)
        Try
            GetType(MusicBeeApplication).GetMethod("LoadConfigurationSettings", BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, Nothing)
            Dim song As New MediaFile()
            song(TagCode.Genre) = "Hard Rock"
            Assert.Equal("Rock", song(TagCode.GenreCategory))
        Finally
            MusicBee.Settings.EnvironmentSettings.DefaultGenreCategoryMapping.Clear()
            mapping.SetValue(Nothing, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Find Artwork with the category of the shipped first-start settings: the downloader opens
    ''' (its designer texts are read) on album covers and lists the selected file's album.
    ''' </summary>
    <Fact>
    Public Sub FindArtworkOpensOnTheAlbumsOfTheSelectedFiles()
        Dim song As MediaFile = ImportSong("covers")
        song(TagCode.Album) = "Weather"
        Fonts.Initialise()
        Dim category As Integer = MusicBee.Settings.DialogWindowConfiguration.ArtworkDownloader.Category
        MusicBee.Settings.DialogWindowConfiguration.ArtworkDownloader.Load(New MusicBee.Settings.ApplicationSettings(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AppData", "MusicBee3Settings.ini"), False, Nothing))
        Try
            Using dialog As New ArtworkDownloaderDialog()
                dialog.Load(New List(Of MediaFile) From {song}, ArtworkDownloadCategory.None)
                Dim panel As ArtworkDownloaderPanel = dialog.Controls.OfType(Of ArtworkDownloaderPanel)().Single()
                Assert.Equal(ArtworkDownloadCategory.AlbumCover, panel.DownloadCategory)
                Dim fileList = DirectCast(GetType(ArtworkDownloaderPanel).GetField("fileList", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(panel), MusicBee.Controls.VirtualListView)
                Assert.Equal(1, fileList.ItemCount)
            End Using
        Finally
            MusicBee.Settings.DialogWindowConfiguration.ArtworkDownloader.Category = category
        End Try
    End Sub

    ''' <summary>
    ''' Rescan Artwork in the artwork priority dialog with "Embedded" moved between two filters
    ''' shows the order error and leaves the dialog open on the edited order, to be corrected.
    ''' </summary>
    <Fact>
    Public Sub RescanArtworkWithEmbeddedInTheMiddleKeepsThePriorityDialogOpen()
        Fonts.Initialise()
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Dim filter As String() = MusicBee.Settings.TaggingSettings.Artwork.ScanFilter
        Dim rules As FileNamingConvention = MusicBee.Settings.TaggingSettings.Artwork.NamingRules
        MusicBee.Settings.TaggingSettings.Artwork.NamingRules = New FileNamingConvention With {.Rules = {New NamingRule(CType(0, TagCode), "Cover.jpg")}}
        MusicBee.Settings.TaggingSettings.Artwork.ScanFilter = {"Cover.*", "Front.*"}
        Try
            Using user As New Timer With {.Interval = 100}, dialog As New ArtworkPriorityDialog(Point.Empty)
                AddHandler user.Tick, Sub() Application.OpenForms.OfType(Of MusicBee.Controls.ConfirmationDialog)().ToList().ForEach(Sub(box) box.Close())
                user.Start()
                dialog.Show()
                Dim list = DirectCast(GetType(ListSortDialog).GetField("selectionList", flags).GetValue(dialog), MusicBee.Controls.ListBox)
                ' "Embedded", added last, is moved up to second place, between Cover.* and Front.*.
                list.SelectedIndex = list.ItemCount - 1
                For i As Integer = 1 To list.ItemCount - 2
                    DirectCast(GetType(ListSortDialog).GetField("moveUpButton", flags).GetValue(dialog), ToolStripButton).PerformClick()
                Next
                DirectCast(GetType(ArtworkPriorityDialog).GetField("executeButton", flags).GetValue(dialog), MusicBee.Controls.Button).PerformClick()
                Assert.False(dialog.IsDisposed)
                Assert.Equal("Embedded", list(1).ToString())
            End Using
        Finally
            MusicBee.Settings.TaggingSettings.Artwork.NamingRules = rules
            If filter IsNot Nothing Then MusicBee.Settings.TaggingSettings.Artwork.ScanFilter = filter
        End Try
    End Sub

    ''' <summary>
    ''' The tag editor's Artwork page shows a panel to add a picture to, and a picture added there
    ''' (as its Add button does with the chosen file) is embedded in the file on Save.
    ''' </summary>
    <Fact>
    Public Sub APictureAddedOnTheArtworkPageIsEmbeddedOnSave()
        Dim song As MediaFile = ImportSong("artwork")
        Fonts.Initialise()
        Directory.CreateDirectory(EqualiserManager.SettingsFolderPath.ToString())
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Dim locations As PictureLocations = MusicBee.Settings.TaggingSettings.Artwork.AlbumPictureLocations
        MusicBee.Settings.TaggingSettings.Artwork.AlbumPictureLocations = PictureLocations.EmbedInFile
        Dim rules As FileNamingConvention = MusicBee.Settings.TaggingSettings.Artwork.NamingRules
        MusicBee.Settings.TaggingSettings.Artwork.NamingRules = New FileNamingConvention With {.Rules = {New NamingRule(CType(0, TagCode), "Cover.jpg")}}
        Dim charMapping As KeyValuePair(Of Char, String)() = MusicBee.Settings.EnvironmentConfiguration.CustomInvalidCharMapping
        MusicBee.Settings.EnvironmentConfiguration.CustomInvalidCharMapping = {}
        Try
            Using form As New Form()
                Dim panel As New TagEditorPanel(WindowDock.Floating) With {.Dock = DockStyle.Fill}
                form.Controls.Add(panel)
                form.Show()
                panel.Load(New List(Of MediaFile) From {song}, True)
                Dim tabs As Object = GetType(TagEditorPanel).GetField("mainTabs", flags).GetValue(panel)
                tabs.SelectedTab = GetType(TagEditorPanel).GetField("artworkTab", flags).GetValue(panel)
                Dim addPanel As Control = DirectCast(GetType(TagEditorPanel).GetField("artworkPanel", flags).GetValue(panel), Control).Controls(0)
                Assert.True(addPanel.Height > addPanel.Controls("picture").Bottom, "panel height " & addPanel.Height)
                Dim picture As BufferedData
                Using image As New Bitmap(4, 4)
                    picture = ImagingHelper.GetImageData(image, Imaging.ImageFormat.Jpeg, Size.Empty)
                End Using
                Assert.True(CBool(GetType(TagEditorPanel).GetMethod("SetSaveImageInformation", flags).Invoke(panel, {addPanel, picture, Url.Empty, Nothing})))
                Assert.True(panel.Save(False, False))
                panel.Clear()
            End Using
        Finally
            MusicBee.Settings.TaggingSettings.Artwork.AlbumPictureLocations = locations
            MusicBee.Settings.TaggingSettings.Artwork.NamingRules = rules
            MusicBee.Settings.EnvironmentConfiguration.CustomInvalidCharMapping = charMapping
        End Try
        FileManager.FlushCache()
        Assert.Contains("PICTURE", WaitForFileTags(song.Url, Function(names) names.Contains("PICTURE")))
    End Sub

    ''' <summary>
    ''' For a music file the tag editor's album row shows the album field under its "album:" label:
    ''' the video season and episode fields laid on the same row stay hidden.
    ''' </summary>
    <Fact>
    Public Sub TheTagEditorShowsTheAlbumFieldForAMusicFile()
        Dim song As MediaFile = ImportSong("album")
        Fonts.Initialise()
        Directory.CreateDirectory(EqualiserManager.SettingsFolderPath.ToString())
        Using form As New Form()
            Dim panel As New TagEditorPanel(WindowDock.Floating) With {.Dock = DockStyle.Fill}
            form.Controls.Add(panel)
            form.Show()
            panel.Load(New List(Of MediaFile) From {song}, True)
            Dim field = Function(name As String) DirectCast(GetType(TagEditorPanel).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(panel), Control)
            Assert.False(field("seasonField").Visible)
            Assert.Equal("album:", field("albumLabel").Text)
        End Using
    End Sub

    ''' <summary>
    ''' A run of duplicates (same artist and title) with an .asx reference file inside it is offered
    ''' as its own two files: the first of them is shown and the .asx, which the manager skips, is not.
    ''' </summary>
    <Fact>
    Public Sub TheDuplicatesManagerOffersARunsFilesAndNotTheAsxInsideIt()
        Fonts.Initialise()
        Dim files As New List(Of MediaFile)
        For Each name As String In New String() {"first.wav", "reference.asx", "second.wav", "other.wav"}
            Dim file As New MediaFile(New Url(Path.Combine(root, "duplicates", name)))
            file(TagCode.Artist) = If(name = "other.wav", "The Lanterns", "Nora Field")
            file(TagCode.Title) = "Morning Light"
            files.Add(file)
        Next
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Dim fields As List(Of TagCode) = MusicBee.Settings.DialogWindowConfiguration.DuplicatesManager.Fields
        MusicBee.Settings.DialogWindowConfiguration.DuplicatesManager.Fields = New List(Of TagCode)
        Try
            Using dialog As New DuplicatesManagerDialog()
                Dim panel = DirectCast(GetType(DuplicatesManagerDialog).GetField("mainPanel", flags).GetValue(dialog), DuplicatesManagerPanel)
                panel.Load(New List(Of MediaFile)(files))
                Dim trackList = DirectCast(GetType(DuplicatesManagerPanel).GetField("trackList", flags).GetValue(panel), MusicBee.Controls.ListView)
                Dim shown As New List(Of String)
                For i As Integer = 0 To trackList.ItemCount - 1
                    shown.Add(trackList(i)(2).Text)
                    shown.Add(trackList(i)(4).Text)
                Next
                Assert.Contains(files(0).Url.ToString(), shown)
                Assert.Contains(files(2).Url.ToString(), shown)
                Assert.DoesNotContain(files(1).Url.ToString(), shown)
            End Using
        Finally
            MusicBee.Settings.DialogWindowConfiguration.DuplicatesManager.Fields = fields
        End Try
    End Sub

    ''' <summary>
    ''' Auto-Tag by Album on two files of which only the second has a cover: the cover is not
    ''' taken as the picture the files share, so saving doesn't give it to the first file.
    ''' </summary>
    <Fact>
    Public Sub AutoTagByAlbumSharesNoCoverThatOnlyTheSecondFileHas()
        Dim song As MediaFile = ImportSong("nocover")
        Dim cover As String = Path.Combine(root, "music", "cover.jpg")
        Using image As New Bitmap(4, 4)
            image.Save(cover, Imaging.ImageFormat.Jpeg)
        End Using
        Dim covered As MediaFile = song.Clone()
        covered.Artwork.Add(New PictureInformation(PictureCategory.AlbumCover, "", PictureLocations.LinkToSource, New Url(cover), Nothing))
        Fonts.Initialise()
        Dim albumFields As List(Of TagCode) = MusicBee.Settings.DialogWindowConfiguration.AutoTag.AlbumFields
        MusicBee.Settings.DialogWindowConfiguration.AutoTag.AlbumFields = New List(Of TagCode)
        Using window As New AlbumAutoTagger()
            MusicBee.Settings.DialogWindowConfiguration.AutoTag.AlbumFields = albumFields
            window.Load(New List(Of MediaFile) From {song, covered})
            Dim panel As AlbumAutoTaggerPanel = window.Controls.OfType(Of AlbumAutoTaggerPanel)().Single()
            Assert.Empty(DirectCast(GetType(AlbumAutoTaggerPanel).GetField("workingPictures", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(panel), List(Of Picture)))
        End Using
    End Sub

    ''' <summary>
    ''' On the Artwork page of a track without pictures, the only panel (the empty Add panel) shows
    ''' its primary picture box: a click on it leaves the box ticked and changes nothing.
    ''' </summary>
    <Fact>
    Public Sub ThePrimaryPictureBoxOfATrackWithoutPicturesCanBeClicked()
        Dim song As MediaFile = ImportSong("nopicture")
        Fonts.Initialise()
        Directory.CreateDirectory(EqualiserManager.SettingsFolderPath.ToString())
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Using form As New Form()
            Dim panel As New TagEditorPanel(WindowDock.Floating) With {.Dock = DockStyle.Fill}
            form.Controls.Add(panel)
            form.Show()
            panel.Load(New List(Of MediaFile) From {song}, True)
            Dim tabs As Object = GetType(TagEditorPanel).GetField("mainTabs", flags).GetValue(panel)
            tabs.SelectedTab = GetType(TagEditorPanel).GetField("artworkTab", flags).GetValue(panel)
            Dim addPanel As Control = DirectCast(GetType(TagEditorPanel).GetField("artworkPanel", flags).GetValue(panel), Control).Controls(0)
            Dim primaryBox As Control = addPanel.Controls("primaryCheckBox")
            Assert.True(primaryBox.Visible)
            GetType(TagEditorPanel).GetMethod("picturePrimaryCheck_Click", flags).Invoke(panel, {primaryBox, EventArgs.Empty})
            Assert.False(panel.IsDirty)
        End Using
    End Sub

    ''' <summary>
    ''' The tag inspector on a file that is not found offers no + (add): there is no file to add a
    ''' tag to.
    ''' </summary>
    <Fact>
    Public Sub TheTagInspectorOffersNoAddForAMissingFile()
        LoadSupportedFiles()
        Dim song As New MediaFile(New Url(Path.Combine(root, "gone.wav")))
        Assert.False(song.Exists)
        Fonts.Initialise()
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Using dialog As New TagInspectorDialog()
            dialog.Load(song)
            Dim panel As Object = GetType(TagInspectorDialog).GetField("mainPanel", flags).GetValue(dialog)
            Assert.False(DirectCast(GetType(TagInspectorPanel).GetField("addButton", flags).GetValue(panel), Control).Enabled)
        End Using
    End Sub

    ''' <summary>
    ''' Move down in the tag inspector with no row selected (as after a format switch) moves
    ''' nothing: the rows stay as listed.
    ''' </summary>
    <Fact>
    Public Sub MoveDownInTheTagInspectorWithNoRowSelectedMovesNothing()
        Dim song As MediaFile = ImportSong("unselected")
        Fonts.Initialise()
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Using dialog As New TagInspectorDialog()
            dialog.Load(song)
            Dim panel As Object = GetType(TagInspectorDialog).GetField("mainPanel", flags).GetValue(dialog)
            Dim tagGrid = DirectCast(GetType(TagInspectorPanel).GetField("tagGrid", flags).GetValue(panel), MusicBee.Controls.ListView)
            Assert.Equal(-1, tagGrid.SelectedIndex)
            Dim first As String = tagGrid(0)(2).Text
            GetType(TagInspectorPanel).GetMethod("moveDownButton_Click", flags).Invoke(panel, {Nothing, EventArgs.Empty})
            Assert.Equal(2, tagGrid.ItemCount)
            Assert.Equal(first, tagGrid(0)(2).Text)
        End Using
    End Sub

    ''' <summary>
    ''' The tag editor's Sorting page marks an empty sort-as box of an artist that has no custom sort
    ''' value with "no custom sort value is defined for this name".
    ''' </summary>
    <Fact>
    Public Sub TheSortingPageMarksAnArtistWithoutACustomSortValue()
        Dim song As MediaFile = ImportSong("unsorted")
        song(TagCode.Artist) = "Tomas Reyes"
        Fonts.Initialise()
        Directory.CreateDirectory(EqualiserManager.SettingsFolderPath.ToString())
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Using form As New Form()
            Dim panel As New TagEditorPanel(WindowDock.Floating) With {.Dock = DockStyle.Fill}
            form.Controls.Add(panel)
            form.Show()
            panel.Load(New List(Of MediaFile) From {song}, True)
            Dim tabs As Object = GetType(TagEditorPanel).GetField("mainTabs", flags).GetValue(panel)
            tabs.SelectedTab = GetType(TagEditorPanel).GetField("sortingTab", flags).GetValue(panel)
            Dim alerts As Object = GetType(TagEditorPanel).GetField("alertProvider", flags).GetValue(panel)
            Assert.Equal("no custom sort value is defined for this name", alerts.GetError(GetType(TagEditorPanel).GetField("artistSortAsField", flags).GetValue(panel)))
        End Using
    End Sub

End Class
