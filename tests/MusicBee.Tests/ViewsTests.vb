Imports System.Threading
Imports MusicBee.Media
Imports Xunit

''' <summary>
''' The track list of the main window (MediaListView).
''' </summary>
Public Class ViewsTests

    Private Shared Function NewTrack(ByVal artist As String, ByVal title As String) As MediaFile
        Dim file As New MediaFile()
        file(TagCode.Artist) = artist
        file(TagCode.Title) = title
        Return file
    End Function

    Private Shared Function DisplayedCount(ByVal list As MediaListView) As Integer
        Return DirectCast(list, IMediaFileGrid).GetDisplayedFiles().Count
    End Function

    ''' <summary>
    ''' Waits for the list's loading thread to show the count, or for the time to run out.
    ''' </summary>
    Private Shared Function WaitForCount(ByVal list As MediaListView, ByVal count As Integer) As Integer
        Dim deadline As Date = Date.UtcNow.AddSeconds(10)
        Do While DisplayedCount(list) <> count AndAlso Date.UtcNow < deadline
            Thread.Sleep(20)
        Loop
        Return DisplayedCount(list)
    End Function

    ''' <summary>
    ''' A filter typed in the search box reaches the list as ApplyTextSearchFilter: the list then
    ''' shows only the tracks whose tags hold the text, and an empty filter shows them all again.
    ''' </summary>
    <Fact>
    Public Sub SearchTextNarrowsTheTrackList()
        ' The start builds the shared fonts before any view is created.
        Fonts.Initialise()
        Using list As New MediaListView(PanelContainer.None, ControlClassId.Control)
            Dim tracks As New List(Of MediaFile) From {
                NewTrack("The Beatles", "Let It Be"),
                NewTrack("Nina Simone", "Feeling Good"),
                NewTrack("The Beatles", "Yesterday")}
            Dim loaded As New ManualResetEvent(False)
            list.LoadFiles(tracks, False, False, Nothing, Sub() loaded.Set())
            Assert.True(loaded.WaitOne(10000))
            Assert.Equal(3, DisplayedCount(list))

            list.ApplyTextSearchFilter("beatles")
            Assert.Equal(2, WaitForCount(list, 2))
            Assert.All(DirectCast(list, IMediaFileGrid).GetDisplayedFiles(), Sub(file) Assert.Equal("The Beatles", file(TagCode.Artist)))

            list.ApplyTextSearchFilter("")
            Assert.Equal(3, WaitForCount(list, 3))
        End Using
    End Sub

    ''' <summary>
    ''' Clearing the rows but not the source files (Clear(False)) keeps the files, so the next
    ''' filter lists them again.
    ''' </summary>
    <Fact>
    Public Sub ClearWithoutSourceFilesKeepsThemForTheNextFilter()
        Fonts.Initialise()
        Using list As New MediaListView(PanelContainer.None, ControlClassId.Control)
            Dim loaded As New ManualResetEvent(False)
            list.LoadFiles(New List(Of MediaFile) From {NewTrack("The Beatles", "Let It Be"), NewTrack("Nina Simone", "Feeling Good")}, False, False, Nothing, Sub() loaded.Set())
            Assert.True(loaded.WaitOne(10000))
            list.Clear(False)
            Assert.Equal(0, DisplayedCount(list))
            list.ApplyTextSearchFilter("")
            Assert.Equal(2, WaitForCount(list, 2))
        End Using
    End Sub

    ''' <summary>
    ''' Hiding the track information panel hides its scroll bar, which stands beside it in the
    ''' parent: the panel's OnVisibleChanged never called the base, so the bar stayed on screen.
    ''' </summary>
    <Fact>
    Public Sub HidingTheTrackInformationPanelHidesItsScrollBar()
        Fonts.Initialise()
        ' Under Mono the start draws the program's own scroll bars (Settings.CurrentTheme.Initialise).
        Dim nativeScrollBars As Boolean = Settings.CurrentTheme.Settings.UseNativeScrollBars
        Settings.CurrentTheme.Settings.UseNativeScrollBars = False
        Try
            Using host As New System.Windows.Forms.Form()
                Dim panel As New TrackInfoPanel(PanelContainer.None) With {.Size = New Size(300, 150)}
                panel.Initialise()
                host.Controls.Add(panel)
                host.Show()
                panel.AutoScrollHeight = 600
                Dim bar As Control = host.Controls.Cast(Of Control)().First(Function(c) c.GetType().Name = "SkinnedScrollBar")
                Assert.True(bar.Visible)
                panel.Visible = False
                Assert.False(bar.Visible)
            End Using
        Finally
            Settings.CurrentTheme.Settings.UseNativeScrollBars = nativeScrollBars
        End Try
    End Sub

    ''' <summary>
    ''' A podcast list sorted by Title shows its episodes in title order, whatever order the
    ''' library gives them in.
    ''' </summary>
    <Fact>
    Public Sub PodcastEpisodesFollowTheListSort()
        Fonts.Initialise()
        Using list As New MediaListView(PanelContainer.None, ControlClassId.Control)
            list.Settings = New MediaListViewSettings With {
                .ListType = MediaListType.TrackDetail,
                .ContentLocation = New ContentLocation(ContentType.Podcast),
                .Fields = {Fields.GetValue(TagCode.Title)},
                .SortColumns = {New ColumnSortOrder(0, SortOrder.Ascending)}}
            list.UpdateConfiguration()
            Dim loaded As New ManualResetEvent(False)
            list.LoadFiles(New List(Of MediaFile) From {NewTrack("Cast", "First"), NewTrack("Cast", "Third"), NewTrack("Cast", "Second")}, False, False, Nothing, Sub() loaded.Set())
            Assert.True(loaded.WaitOne(10000))
            Assert.Equal({"First", "Second", "Third"}, DirectCast(list, IMediaFileGrid).GetDisplayedFiles().Select(Function(f) f(TagCode.Title)))
        End Using
    End Sub

    ''' <summary>
    ''' A smart playlist is ranked in the order it is shown: after a sort by Title each row's
    ''' source index is its place in the list.
    ''' </summary>
    <Fact>
    Public Sub SmartPlaylistIsRankedInTheOrderShown()
        Fonts.Initialise()
        Using list As New MediaListView(PanelContainer.None, ControlClassId.Control)
            Dim url As New Url(IO.Path.Combine(IO.Path.GetTempPath(), "ViewsTests Top.xautopf"))
            list.Settings = New MediaListViewSettings With {
                .ListType = MediaListType.TrackDetail,
                .ContentLocation = New ContentLocation(ContentType.Playlist, url),
                .ContentSourceFolder = New SmartPlaylist(url),
                .Fields = {Fields.GetValue(TagCode.Title)},
                .SortColumns = {New ColumnSortOrder(0, SortOrder.Ascending)}}
            list.UpdateConfiguration()
            Dim loaded As New ManualResetEvent(False)
            list.LoadFiles(New List(Of MediaFile) From {NewTrack("Cast", "Third"), NewTrack("Cast", "First"), NewTrack("Cast", "Second")}, False, False, Nothing, Sub() loaded.Set())
            Assert.True(loaded.WaitOne(10000))
            list.SelectAll()
            Assert.Equal({0, 1, 2}, list.GetSelectedIndices(SelectedIndexType.SourceFileIndex))
        End Using
    End Sub

    ''' <summary>
    ''' The Time column shows each track's length as m:ss (a plain field, not a virtual tag).
    ''' </summary>
    <Fact>
    Public Sub TimeColumnShowsTheTrackLength()
        Fonts.Initialise()
        Using list As New MediaListView(PanelContainer.None, ControlClassId.Control)
            list.Settings = New MediaListViewSettings With {
                .ListType = MediaListType.TrackDetail,
                .Fields = {Fields.GetValue(TagCode.Title), Fields.GetValue(TagCode.FileDuration)},
                .SortColumns = New ColumnSortOrder() {}}
            list.UpdateConfiguration()
            Dim track As MediaFile = NewTrack("Nina Simone", "Feeling Good")
            track.Duration = New Duration(65000)
            Dim loaded As New ManualResetEvent(False)
            list.LoadFiles(New List(Of MediaFile) From {track}, False, False, Nothing, Sub() loaded.Set())
            Assert.True(loaded.WaitOne(10000))
            Assert.Equal("1:05", New Controls.ListView.ListViewSubItem(list, 0, 1).Text)
        End Using
    End Sub

    ''' <summary>
    ''' A WAV tagged in its RIFF INFO chunk (artist in IART), as read by the scan, shows its artist
    ''' in the Artist column.
    ''' </summary>
    <Fact>
    Public Sub ArtistColumnShowsTheArtistOfAWaveTaggedInRiffInfo()
        Fonts.Initialise()
        Dim chunk As New IO.MemoryStream()
        Using writer As New IO.BinaryWriter(chunk)
            For Each field As String() In {New String() {"INAM", "Wave Title"}, New String() {"IART", "Wave Artist"}}
                writer.Write(Text.Encoding.ASCII.GetBytes(field(0)))
                writer.Write(12)
                writer.Write(Text.Encoding.ASCII.GetBytes(field(1).PadRight(12, ChrW(0))))
            Next
        End Using
        Dim info As Byte() = chunk.ToArray()
        Dim filePath As String = IO.Path.Combine(IO.Path.GetTempPath(), "ViewsTests-riff-info.wav")
        Using writer As New IO.BinaryWriter(IO.File.Create(filePath))
            writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
            writer.Write(4 + 24 + 8 + 1600 + 12 + info.Length)
            writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            writer.Write(16)
            writer.Write(CShort(1))
            writer.Write(CShort(1))
            writer.Write(8000)
            writer.Write(16000)
            writer.Write(CShort(2))
            writer.Write(CShort(16))
            writer.Write(Text.Encoding.ASCII.GetBytes("data"))
            writer.Write(1600)
            writer.Write(New Byte(1599) {})
            writer.Write(Text.Encoding.ASCII.GetBytes("LIST"))
            writer.Write(4 + info.Length)
            writer.Write(Text.Encoding.ASCII.GetBytes("INFO"))
            writer.Write(info)
        End Using
        Dim track As MediaFile = Media.File.GetFile(New Url(filePath), FileCodec.Wave)
        Using list As New MediaListView(PanelContainer.None, ControlClassId.Control)
            list.Settings = New MediaListViewSettings With {
                .ListType = MediaListType.TrackDetail,
                .Fields = {Fields.GetValue(TagCode.Title), Fields.GetValue(TagCode.Artist)},
                .SortColumns = New ColumnSortOrder() {}}
            list.UpdateConfiguration()
            Dim loaded As New ManualResetEvent(False)
            list.LoadFiles(New List(Of MediaFile) From {track}, False, False, Nothing, Sub() loaded.Set())
            Assert.True(loaded.WaitOne(10000))
            Assert.Equal("Wave Title", New Controls.ListView.ListViewSubItem(list, 0, 0).Text)
            Assert.Equal("Wave Artist", New Controls.ListView.ListViewSubItem(list, 0, 1).Text)
        End Using
    End Sub

    ''' <summary>
    ''' In the album and tracks layout an album's header rows show its picture (for an album
    ''' without artwork the unknown album picture) with the album's name beside it.
    ''' </summary>
    <Fact>
    Public Sub AlbumHeaderShowsItsPictureAndName()
        Fonts.Initialise()
        Using list As New MediaListView(PanelContainer.None, ControlClassId.Control)
            Dim colors As ColorSet = list.RowColors
            colors.Default = New ColorElement With {.ForeColor = Color.Black, .BackColor = Color.White}
            list.RowColors = colors
            Dim layout As New Settings.AlbumAndTracksLayoutOptions()
            layout.Field(0) = TagCode.Album
            list.Settings = New MediaListViewSettings With {
                .ListType = MediaListType.SmallAlbumAndTracks,
                .Fields = {Fields.GetValue(TagCode.Title), Fields.GetValue(TagCode.Rating)},
                .SortColumns = New ColumnSortOrder() {},
                .AlbumAndTracksLayout = layout}
            list.Size = New Size(400, 300)
            list.UpdateConfiguration()
            Dim track As MediaFile = NewTrack("Nina Simone", "Feeling Good")
            track(TagCode.Album) = "Wild Is the Wind"
            Dim loaded As New ManualResetEvent(False)
            list.LoadFiles(New List(Of MediaFile) From {track}, False, False, Nothing, Sub() loaded.Set())
            Assert.True(loaded.WaitOne(10000))
            Dim grid As Control = list.Controls(0)
            Using shot As New Bitmap(grid.Width, grid.Height)
                Using g As Graphics = Graphics.FromImage(shot)
                    GetType(Control).GetMethod("OnPaint", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(grid, {New PaintEventArgs(g, grid.ClientRectangle)})
                End Using
                ' The picture at the top left is not left blank.
                Assert.True(CountPixels(shot, New Rectangle(4, 6, 50, 40), 0.95) > 0)
                ' The album's name is written in the first header row, right of the picture and
                ' left of the Rating column.
                Assert.True(CountPixels(shot, New Rectangle(80, 2, 75, 18), 0.5) > 0)
            End Using
        End Using
    End Sub

    Private Shared Function CountPixels(ByVal shot As Bitmap, ByVal area As Rectangle, ByVal belowBrightness As Single) As Integer
        Dim count As Integer = 0
        For x As Integer = area.Left To area.Right - 1
            For y As Integer = area.Top To area.Bottom - 1
                If shot.GetPixel(x, y).GetBrightness() < belowBrightness Then count += 1
            Next
        Next
        Return count
    End Function

    ''' <summary>
    ''' View > Artists (and the album view's Albums and Artists items) set the VariableHeightArtwork
    ''' layout: the main window shows it in the artwork panel, grouped by artist.
    ''' </summary>
    <Fact>
    Public Sub ArtistsLayoutIsShownByTheArtworkPanel()
        Assert.True(New ContentView(ContentLayout.VariableHeightArtwork).IsStandardArtworkLayout)
    End Sub

    ''' <summary>
    ''' A highlighting rule colours the Highlight cell of the rows whose files it matches, and
    ''' leaves the other rows' cells blank.
    ''' </summary>
    <Fact>
    Public Sub HighlightingRuleColoursTheMatchingRows()
        Fonts.Initialise()
        Dim savedRules As HighlightingRule() = HighlightingRulesManager.ActiveFileRules
        HighlightingRulesManager.ActiveFileRules = {New HighlightingRule("Nina", New Query(New QueryCondition(TagCode.Artist, "Nina Simone")), Nothing, Color.Red, False, False)}
        Try
            Using list As New MediaListView(PanelContainer.None, ControlClassId.Control)
                list.Settings = New MediaListViewSettings With {
                    .ListType = MediaListType.TrackDetail,
                    .Fields = {Fields.GetValue(TagCode.Highlight), Fields.GetValue(TagCode.Title)},
                    .SortColumns = New ColumnSortOrder() {}}
                list.Size = New Size(400, 300)
                list.UpdateConfiguration()
                Dim loaded As New ManualResetEvent(False)
                list.LoadFiles(New List(Of MediaFile) From {NewTrack("Nina Simone", "Feeling Good"), NewTrack("The Beatles", "Yesterday")}, False, False, Nothing, Sub() loaded.Set())
                Assert.True(loaded.WaitOne(10000))
                Dim grid As Control = list.Controls(0)
                Using shot As New Bitmap(grid.Width, grid.Height)
                    Using g As Graphics = Graphics.FromImage(shot)
                        GetType(Control).GetMethod("OnPaint", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(grid, {New PaintEventArgs(g, grid.ClientRectangle)})
                    End Using
                    Dim rowHeight As Integer = list.ItemHeight
                    Dim isRed = Function(c As Color) c.R > 200 AndAlso c.G < 60 AndAlso c.B < 60
                    Dim redIn = Function(row As Integer) Enumerable.Range(0, shot.Width).Any(Function(x) isRed(shot.GetPixel(x, row * rowHeight + rowHeight \ 2)))
                    Assert.True(redIn(0))
                    Assert.False(redIn(1))
                End Using
            End Using
        Finally
            HighlightingRulesManager.ActiveFileRules = savedRules
        End Try
    End Sub

    ''' <summary>
    ''' After a row is added below the first rule, the "-" of the rule that moved down deletes that
    ''' rule, not the new row.
    ''' </summary>
    <Fact>
    Public Sub HighlightingRulesEditorDeletesTheRuleThatMovedDown()
        Fonts.Initialise()
        Dim savedFileRules As HighlightingRule() = HighlightingRulesManager.FileRules
        Dim savedActiveRules As HighlightingRule() = HighlightingRulesManager.ActiveFileRules
        HighlightingRulesManager.FileRules = {
            New HighlightingRule("Nina", New Query(New QueryCondition(TagCode.Artist, "Nina Simone")), Nothing, Color.Red, False, False),
            New HighlightingRule("Beatles", New Query(New QueryCondition(TagCode.Artist, "The Beatles")), Nothing, Color.Blue, False, False)}
        Try
            Using editor As New HighlightingRulesEditor(Point.Empty, True)
                Dim click = Sub(button As Control) GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(button, {EventArgs.Empty})
                Dim buttons = Function(text As String)
                                  Dim found As New List(Of MusicBee.Controls.Button)
                                  Dim pending As New Stack(Of Control)({editor})
                                  While pending.Count > 0
                                      For Each child As Control In pending.Pop().Controls
                                          If TypeOf child Is MusicBee.Controls.Button AndAlso child.Text = text Then found.Add(DirectCast(child, MusicBee.Controls.Button))
                                          pending.Push(child)
                                      Next
                                  End While
                                  Return found.OrderBy(Function(b) b.Top).ToList()
                              End Function
                click(buttons("+")(0))
                click(buttons("-")(2))
                click(buttons(Localisation.SaveValue)(0))
                Assert.Equal({"Nina"}, HighlightingRulesManager.FileRules.Select(Function(rule) rule.Name).ToArray())
            End Using
        Finally
            HighlightingRulesManager.FileRules = savedFileRules
            HighlightingRulesManager.ActiveFileRules = savedActiveRules
        End Try
    End Sub

    ''' <summary>
    ''' A rule made inactive in the editor stays active when the editor is cancelled.
    ''' </summary>
    <Fact>
    Public Sub HighlightingRulesEditorCancelKeepsTheRuleActive()
        Fonts.Initialise()
        Dim savedFileRules As HighlightingRule() = HighlightingRulesManager.FileRules
        HighlightingRulesManager.FileRules = {New HighlightingRule("Nina", New Query(New QueryCondition(TagCode.Artist, "Nina Simone")), Nothing, Color.Red, False, False)}
        Try
            Using editor As New HighlightingRulesEditor(Point.Empty, True)
                Dim click = Sub(target As Control) GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(target, {EventArgs.Empty})
                Dim found As New List(Of Control)
                Dim pending As New Stack(Of Control)({editor})
                While pending.Count > 0
                    For Each child As Control In pending.Pop().Controls
                        found.Add(child)
                        pending.Push(child)
                    Next
                End While
                click(found.OfType(Of MusicBee.Controls.CheckBox)().OrderBy(Function(box) box.Left).First())
                click(found.OfType(Of MusicBee.Controls.Button)().First(Function(button) button.Text = Localisation.CancelValue))
                Assert.False(HighlightingRulesManager.FileRules(0).Disabled)
            End Using
        Finally
            HighlightingRulesManager.FileRules = savedFileRules
        End Try
    End Sub

    ''' <summary>
    ''' A refresh of the files (a rating set by a hotkey) empties the album view's picture cache,
    ''' which only a paint fills again: the pictures are redrawn.
    ''' </summary>
    <Fact>
    Public Sub AlbumViewIsRepaintedAfterItsFilesAreRefreshed()
        Fonts.Initialise()
        Dim guiThreadId As Integer = MusicBeeApplication.GuiThreadId
        MusicBeeApplication.GuiThreadId = Thread.CurrentThread.ManagedThreadId
        Dim panel = DirectCast(Activator.CreateInstance(GetType(MusicBeeMain).GetNestedType("MediaArtworkPanel", Reflection.BindingFlags.NonPublic)), Control)
        Try
            Using form As New Form()
                form.Controls.Add(panel)
                form.Show()
                Dim invalidated As Boolean
                AddHandler panel.Controls(0).Invalidated, Sub() invalidated = True
                DirectCast(panel, IMediaFileGrid).RefreshFiles({NewTrack("Nina Simone", "Feeling Good")}, TagCode.Rating)
                Assert.True(invalidated)
            End Using
        Finally
            MusicBeeApplication.GuiThreadId = guiThreadId
        End Try
    End Sub

    ''' <summary>
    ''' The main window's tabs name the playlist directory and the music explorer by the
    ''' navigator's names (the explorer of an artist by the artist), not by their raw type names.
    ''' </summary>
    <Fact>
    Public Sub TabsShowThePlaylistsAndMusicExplorerByName()
        Dim title = Function(location As ContentLocation) CStr(GetType(MusicBeeMain).GetMethod("GetLocationTitle", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).Invoke(Nothing, {location}))
        Assert.Equal(Localisation.Playlists, title(New ContentLocation(ContentType.PlaylistDirectory)))
        Assert.Equal("Music Explorer", title(New ContentLocation(ContentType.MusicExplorer)))
        Assert.Equal("Nina Simone", title(New ContentLocation(ContentType.MusicExplorer, New Url("Nina Simone"))))
    End Sub

    ''' <summary>
    ''' Sorting by Episode Date a track whose episode date is a whole number that is no year (a
    ''' compact date) sorts it first, as an unreadable date, instead of failing the sort.
    ''' </summary>
    <Fact>
    Public Sub AnEpisodeDateSortTakesAWholeNumberThatIsNoYear()
        Dim compact As MediaFile = NewTrack("Cast", "Compact")
        compact(TagCode.EpisodeDate) = "20231105"
        Dim dated As MediaFile = NewTrack("Cast", "Dated")
        dated(TagCode.EpisodeDate) = "2023"
        Dim files As New List(Of MediaFile) From {dated, compact}
        files.Sort(New MediaFileComparer(TagCode.EpisodeDate))
        Assert.Equal({"Compact", "Dated"}, files.Select(Function(f) f(TagCode.Title)))
    End Sub

    Private Shared Function GenreBrowser(ParamArray genres As String()) As ThumbBrowserPanel
        Fonts.Initialise()
        Dim browser As New ThumbBrowserPanel(PanelContainer.None)
        browser.Settings.DisplayField = TagCode.Genre
        browser.UpdateConfiguration()
        browser.SetSourceFiles(genres.Select(Function(genre)
                                                 Dim file As New MediaFile()
                                                 file(TagCode.Genre) = genre
                                                 Return file
                                             End Function).ToArray())
        browser.BuildPanel(Nothing)
        Return browser
    End Function

    ''' <summary>
    ''' With "The " ignored in artist names (Preferences), the thumbnail browser listing genres
    ''' still selects a genre that starts with it by its name (as a reload restores the
    ''' selection), not the row that the artist-style name would reach.
    ''' </summary>
    <Fact>
    Public Sub TheThumbnailBrowserSelectsAGenreByItsName()
        Dim ignorePrefixes As Boolean = MusicBee.Settings.GuiSettings.Sort.IgnoreNamePrefixes
        Dim prefixList As List(Of String) = MusicBee.Settings.GuiSettings.Sort.IgnoreNamePrefixList
        MusicBee.Settings.GuiSettings.Sort.IgnoreNamePrefixes = True
        MusicBee.Settings.GuiSettings.Sort.IgnoreNamePrefixList = New List(Of String) From {"The "}
        Try
            Using browser As ThumbBrowserPanel = GenreBrowser("Blues Rock", "The Blues")
                browser.SetSelectedValue("The Blues", False)
                Assert.Equal("The Blues", browser.SelectedValue)
            End Using
        Finally
            MusicBee.Settings.GuiSettings.Sort.IgnoreNamePrefixes = ignorePrefixes
            MusicBee.Settings.GuiSettings.Sort.IgnoreNamePrefixList = If(prefixList, New List(Of String))
        End Try
    End Sub

    ''' <summary>
    ''' Typing the letter of the selected last row again in the thumbnail browser keeps it
    ''' selected: there is no next row with that letter.
    ''' </summary>
    <Fact>
    Public Sub TypingTheLetterOfTheLastRowAgainKeepsItSelected()
        Using browser As ThumbBrowserPanel = GenreBrowser("Ambient", "Blues")
            browser.SetSelectedValue("Blues", False)
            Dim grid As Object = GetType(ThumbBrowserPanel).GetField("thumbGrid", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(browser)
            grid.GetType().GetMethod("OnKeyPress", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(grid, {New System.Windows.Forms.KeyPressEventArgs("b"c)})
            Assert.Equal("Blues", browser.SelectedValue)
        End Using
    End Sub

    ''' <summary>
    ''' The Now Playing Assistant's track menu, opened in the Tracks view (which hides Remove from
    ''' Queue) and then in Now Playing, offers Remove from Queue there again.
    ''' </summary>
    <Fact>
    Public Sub AssistantMenuOffersRemoveFromQueueInNowPlayingAfterTheTracksView()
        Fonts.Initialise()
        Const flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        Using panel As New SearchNavigationPanel(PanelContainer.NowPlayingAssistant, ContentType.Music)
            Dim member As Func(Of String, Object) = Function(name) GetType(SearchNavigationPanel).GetField(name, flags).GetValue(panel)
            Dim invoke As Action(Of String, Object()) = Sub(name, args) GetType(SearchNavigationPanel).GetMethod(name, flags).Invoke(panel, args)
            Dim list As MediaListView = DirectCast(member("fileList"), MediaListView)
            Dim loaded As New ManualResetEvent(False)
            list.LoadFiles(New List(Of MediaFile) From {NewTrack("Nora Field", "Tide")}, False, False, Nothing, Sub() loaded.Set())
            Assert.True(loaded.WaitOne(10000))
            list.SelectAll()
            invoke("fileList_MouseDown", {list, New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0)})
            invoke("fileListContextMenu_Opening", {member("fileListContextMenu"), New ComponentModel.CancelEventArgs()})
            Assert.False(DirectCast(member("removeFromQueueMenuItem"), ToolStripItem).Available)
            invoke("SetView", {ContentType.NowPlaying})
            invoke("fileListContextMenu_Opening", {member("fileListContextMenu"), New ComponentModel.CancelEventArgs()})
            Assert.True(DirectCast(member("removeFromQueueMenuItem"), ToolStripItem).Available)
        End Using
    End Sub

End Class

''' <summary>
''' The playing tracks panel (the right sidebar's Now Playing list) while the player plays.
''' </summary>
<Collection("Player")>
Public Class PlayingTracksPanelTests

    ''' <summary>
    ''' With upcoming tracks shown, the list starts with the playing track, once, and goes on with
    ''' the tracks still to come.
    ''' </summary>
    <Fact>
    Public Sub UpcomingTracksShowThePlayingTrackOnceThenTheRest()
        Fonts.Initialise()
        StartPlayer()
        ' The sidebar's fields and thumbnail layout as on a first start.
        MusicBee.Settings.PanelConfiguration.PlayingTracks.Load(New MusicBee.Settings.ApplicationSettings("", False, Nothing))
        Dim files As MediaFile() = {"one", "two", "three"}.Select(Function(name) Player.GetFileInformation(WriteWav(name))).ToArray()
        PlayManager.ShuffleEnabled = False
        PlayManager.PlayFiles(files, New ContentLocation(ContentType.Music))
        Thread.Sleep(400)
        Using panel As New PlayingTracksPanel(PanelContainer.MainApplication, ControlClassId.PlayingTracks)
            panel.UpdateConfiguration()
            panel.ShowUpcomingTracks(True)
            Dim deadline As Date = Date.UtcNow.AddSeconds(10)
            Do While panel.GetDisplayedFiles().Count < 3 AndAlso Date.UtcNow < deadline
                Thread.Sleep(20)
            Loop
            Thread.Sleep(200)
            Assert.Equal(files.Select(Function(file) file.Url.ToString()), panel.GetDisplayedFiles().Select(Function(file) file.Url.ToString()))
        End Using
        PlayManager.Stop(0)
    End Sub

    ''' <summary>
    ''' In the upcoming view laid out as albums and tracks, Delete on a selection of album header
    ''' rows only (rows with no track) removes nothing, and throws nothing.
    ''' </summary>
    <Fact>
    Public Sub DeletingOnlyAlbumHeaderRowsOfTheUpcomingAlbumsRemovesNothing()
        Fonts.Initialise()
        StartPlayer()
        MusicBee.Settings.PanelConfiguration.PlayingTracks.Load(New MusicBee.Settings.ApplicationSettings("", False, Nothing))
        Dim files As MediaFile() = {"four", "five"}.Select(Function(name) Player.GetFileInformation(WriteWav(name))).ToArray()
        PlayManager.ShuffleEnabled = False
        PlayManager.PlayFiles(files, New ContentLocation(ContentType.Music))
        Thread.Sleep(400)
        Using panel As New PlayingTracksPanel(PanelContainer.NowPlayingPopup, ControlClassId.Control)
            panel.Settings.ListType = MediaListType.SmallAlbumAndTracks
            panel.Settings.AlbumAndTracksLayout = MusicBee.Settings.LayoutConfiguration.AlbumAndTracksLayout
            panel.ShowUpcomingTracks(True)
            Dim list = DirectCast(GetType(PlayingTracksPanel).GetField("tracksPanel", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(panel), MediaListView)
            Dim deadline As Date = Date.UtcNow.AddSeconds(10)
            Do While panel.GetDisplayedFiles().Count < 2 AndAlso Date.UtcNow < deadline
                Thread.Sleep(20)
            Loop
            Thread.Sleep(200)
            Dim grid As Object = list.Controls(0)
            list.SelectedIndices.Add(Enumerable.Range(0, list.ItemCount).First(Function(row) Not grid.IsRowSelectable(row)))
            GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(grid, {New KeyEventArgs(Keys.Delete)})
            Assert.Equal(2, PlayManager.NowPlayingListCount)
        End Using
        PlayManager.Stop(0)
    End Sub

    ''' <summary>Settings as on a first start, playing through the default output.</summary>
    Friend Shared Sub StartPlayer()
        If Player.IsInitialised Then Return
        Dim applicationData As FolderLocation = MusicBee.Settings.EnvironmentSettings.ApplicationDataPath
        MusicBee.Settings.EnvironmentSettings.ApplicationDataPath = New FolderLocation(IO.Path.GetTempPath())
        MusicBee.Settings.PlayerSettings.Load(New MusicBee.Settings.ApplicationSettings("", False, Nothing))
        MusicBee.Settings.PlayerSettings.Output.Api = DeviceOutputApi.DirectSound
        MusicBeeApplication.PlayerReady.Set()
        Player.Initialise(IntPtr.Zero)
        MusicBee.Settings.EnvironmentSettings.ApplicationDataPath = applicationData
    End Sub

    ''' <summary>Writes three seconds of 16-bit stereo PCM WAV.</summary>
    Friend Shared Function WriteWav(ByVal name As String) As String
        Const rate As Integer = 8000
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "ViewsTests_" & name & ".wav")
        Using writer As New IO.BinaryWriter(IO.File.Create(path))
            writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
            writer.Write(36 + rate * 12)
            writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            writer.Write(16)
            writer.Write(CShort(1))
            writer.Write(CShort(2))
            writer.Write(rate)
            writer.Write(rate * 4)
            writer.Write(CShort(4))
            writer.Write(CShort(16))
            writer.Write(Text.Encoding.ASCII.GetBytes("data"))
            writer.Write(rate * 12)
            For i As Integer = 0 To rate * 3 - 1
                writer.Write(0)
            Next
        End Using
        Return path
    End Function

End Class

''' <summary>
''' Rating the playing track through its commands (the hotkeys' path).
''' </summary>
<Collection("Player")>
Public Class RatingTests

    <Fact>
    Public Sub RatingCommandRatesThePlayingTrack()
        PlayingTracksPanelTests.StartPlayer()
        Dim file As MediaFile = Player.GetFileInformation(PlayingTracksPanelTests.WriteWav("rated"))
        PlayManager.ShuffleEnabled = False
        PlayManager.PlayFiles(New MediaFile() {file}, New ContentLocation(ContentType.Music))
        Thread.Sleep(400)
        ' Saving asks whether the file is a temporary one, which reads the application data path.
        Dim applicationData As FolderLocation = MusicBee.Settings.EnvironmentSettings.ApplicationDataPath
        MusicBee.Settings.EnvironmentSettings.ApplicationDataPath = New FolderLocation(IO.Path.Combine(IO.Path.GetTempPath(), "ViewsTestsAppData"))
        Try
            MusicBeeApplication.Commands.Invoke(ApplicationCommand.RatingNowPlaying4)
            Assert.Equal(80, Player.CurrentMedia.Rating)
        Finally
            MusicBee.Settings.EnvironmentSettings.ApplicationDataPath = applicationData
            PlayManager.Stop(0)
        End Try
    End Sub

End Class

''' <summary>
''' The mini player: Clear List Before Selected from a key while its playing-tracks list is
''' closed, with the window as it stands before that list is first opened, leaves the list whole.
''' </summary>
<Collection("Player")>
Public Class MiniPlayerTests

    <Fact>
    Public Sub ClearBeforeSelectedWithTheListClosedKeepsTheNowPlayingList()
        ' Not constructed: its constructor copies the title of the main window, which these tests don't make.
        Dim miniPlayer As MiniPlayer = DirectCast(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(MiniPlayer)), MiniPlayer)
        GC.SuppressFinalize(miniPlayer)
        PlayManager.SetPlaylist({New MediaFile(), New MediaFile()}, 1, ContentLocation.Empty)
        MusicBeeApplication.MiniPlayer = miniPlayer
        Try
            MusicBeeApplication.Commands.Invoke(ApplicationCommand.NowPlayingListClearBefore)
        Finally
            MusicBeeApplication.MiniPlayer = Nothing
        End Try
        Assert.Equal(2, PlayManager.NowPlayingListCount)
    End Sub

    ''' <summary>
    ''' Touring, added through the column header menu's Set Displayed Fields, comes in as a column
    ''' wide enough to show its "Y" cells.
    ''' </summary>
    <Fact>
    Public Sub TheTouringFieldIsAddedAsAVisibleColumn()
        Fonts.Initialise()
        Using list As New MediaListView(PanelContainer.None, ControlClassId.Control)
            list.Settings = New MediaListViewSettings With {
                .ListType = MediaListType.TrackDetail,
                .Fields = {Fields.GetValue(TagCode.Title)},
                .SortColumns = New ColumnSortOrder() {}}
            list.UpdateConfiguration()
            GetType(MediaListView).GetMethod("SelectFieldsAdd", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(list, {TagCode.ArtistTouring, -1})
            Assert.True(list.Columns(1).Width > 0)
        End Using
    End Sub

    ''' <summary>
    ''' The mini player's Set Displayed Fields: a field dropped where the selector finds no row
    ''' (position -1, the end of the list) becomes the last column of the playing tracks list.
    ''' </summary>
    <Fact>
    Public Sub AFieldMovedToTheEndBecomesTheLastColumn()
        Dim panelType As Type = GetType(MiniPlayer).GetNestedType("MiniPlayerPanel", Reflection.BindingFlags.NonPublic)
        ' Not constructed, as above: a panel of a mini player whose playing tracks list is closed.
        Dim panel As Object = Runtime.Serialization.FormatterServices.GetUninitializedObject(panelType)
        GC.SuppressFinalize(panel)
        Dim miniPlayer As Object = Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(MiniPlayer))
        GC.SuppressFinalize(miniPlayer)
        panelType.GetField("playerForm", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(panel, miniPlayer)
        Dim saved As List(Of Field) = MusicBee.Settings.PanelConfiguration.PlayingTracks.FloatingWindow.TrackDetailFields
        MusicBee.Settings.PanelConfiguration.PlayingTracks.FloatingWindow.TrackDetailFields = New List(Of Field)(FieldHelper.GetFields({TagCode.StatusAlert, TagCode.Rank, TagCode.Title, TagCode.Artist}))
        Try
            panelType.GetMethod("SelectFieldsMove", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(panel, {TagCode.Rank, -1})
            Assert.Equal(New TagCode() {TagCode.StatusAlert, TagCode.Title, TagCode.Artist, TagCode.Rank}, MusicBee.Settings.PanelConfiguration.PlayingTracks.FloatingWindow.TrackDetailFields.Select(Function(field) field.Code).ToArray())
        Finally
            MusicBee.Settings.PanelConfiguration.PlayingTracks.FloatingWindow.TrackDetailFields = saved
        End Try
    End Sub

End Class

''' <summary>
''' The main window's view commands on its track lists.
''' </summary>
<Collection("Plug-in host")>
Public Class MainWindowViewsTests
    Implements IClassFixture(Of MainWindowFixture)

    Private ReadOnly window As MusicBeeMain

    Public Sub New(fixture As MainWindowFixture)
        window = fixture.Window
    End Sub

    Private Shared Function NewTracks(ParamArray titles As String()) As List(Of MediaFile)
        Dim tracks As New List(Of MediaFile)
        For Each title As String In titles
            Dim track As New MediaFile()
            track(TagCode.Title) = title
            tracks.Add(track)
        Next
        Return tracks
    End Function

    ''' <summary>
    ''' Select All (Edit > Select All or its key) selects every row of the list that holds the
    ''' focus, such as the Now Playing list in a sidebar, not of the tab's main panel.
    ''' </summary>
    <Fact>
    Public Sub SelectAllSelectsEveryRowOfTheFocusedList()
        Using list As New MediaListView(PanelContainer.MainApplication, ControlClassId.Control)
            list.Settings = New MediaListViewSettings With {
                .ListType = MediaListType.TrackDetail,
                .Fields = {Fields.GetValue(TagCode.Title)},
                .SortColumns = New ColumnSortOrder() {}}
            list.UpdateConfiguration()
            Dim loaded As New ManualResetEvent(False)
            list.LoadFiles(NewTracks("Alpha", "Bravo", "Charlie"), False, False, Nothing, Sub() loaded.Set())
            Assert.True(loaded.WaitOne(10000))
            window.Controls.Add(list)
            MusicBeeApplication.FocusedControlOverride = list
            Try
                window.InvokeCommand(ApplicationCommand.EditSelectAll, Nothing)
            Finally
                MusicBeeApplication.FocusedControlOverride = Nothing
                window.Controls.Remove(list)
            End Try
            Assert.Equal(3, DirectCast(list, IMediaFileGrid).GetSelectedFiles().Count)
        End Using
    End Sub

    ''' <summary>
    ''' Waits while the tab's list loads on its own thread, as a command or an earlier test started it.
    ''' </summary>
    Private Shared Sub WaitForTheTabsListToLoad()
        Dim tab As Object = GetType(MusicBeeMain).GetField("currentTab", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
        Dim list = TryCast(tab?.GetType().GetField("MainPanel").GetValue(tab), MediaListView)
        Dim loadThread As Reflection.FieldInfo = GetType(MediaListView).GetField("panelLoadThread", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim deadline As Date = Date.UtcNow.AddSeconds(10)
        While list IsNot Nothing AndAlso DirectCast(loadThread.GetValue(list), Thread)?.IsAlive AndAlso Date.UtcNow < deadline
            Application.DoEvents()
            Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>
    ''' A tab's search (a custom search's conditions) and the search box's text are kept in the
    ''' tabs the settings write on exit, so they come back at the next start.
    ''' </summary>
    <Fact>
    Public Sub TabSearchIsKeptForTheNextStart()
        Dim search As New Query(New QueryCondition(TagCode.Artist, "Beta Band"))
        Dim searchBox = DirectCast(GetType(MusicBeeMain).GetField("searchBox", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(window), ToolStripTextBox)
        searchBox.Text = "Beta Band"
        WaitForTheTabsListToLoad()
        window.InvokeCommand(ApplicationCommand.GeneralSetFilter, search)
        WaitForTheTabsListToLoad()
        Try
            MusicBeeMain.OnApplicationClosing()
            Dim initialTabs = Settings.PanelConfiguration.MainForm.InitialTabs
            Assert.Same(search, initialTabs(Settings.PanelConfiguration.MainForm.InitialTabIndex).SearchQueryFilter)
            Assert.Equal("Beta Band", initialTabs(Settings.PanelConfiguration.MainForm.InitialTabIndex).SearchTextFilterValue)
        Finally
            window.InvokeCommand(ApplicationCommand.GeneralResetFilters, Nothing)
            searchBox.Text = ""
        End Try
    End Sub

    ''' <summary>
    ''' Reset Search and Browse Filters also empties the search box, whose text would otherwise
    ''' keep narrowing the shown files.
    ''' </summary>
    <Fact>
    Public Sub ResetFiltersClearsTheSearchText()
        Dim searchBox = DirectCast(GetType(MusicBeeMain).GetField("searchBox", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(window), ToolStripTextBox)
        searchBox.Text = "Beta Band"
        window.InvokeCommand(ApplicationCommand.GeneralResetFilters, Nothing)
        Assert.Equal("", searchBox.Text)
    End Sub

    ''' <summary>
    ''' The text in the search box narrows the Album Covers view to the matching files, as it
    ''' narrows the track list.
    ''' </summary>
    <Fact>
    Public Sub SearchTextNarrowsTheAlbumCovers()
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static
        Dim searchBox = DirectCast(GetType(MusicBeeMain).GetField("searchBox", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(window), ToolStripTextBox)
        searchBox.Text = "Alpha"
        Try
            GetType(MusicBeeMain).GetMethod("LoadCurrentTab", flags).Invoke(Nothing, {New ContentLocation(ContentType.Music), False, Nothing, Nothing, False, New ContentView(ContentLayout.Artwork), NewTracks("Alpha", "Bravo").ToArray(), False})
            Dim tab As Object = GetType(MusicBeeMain).GetField("currentTab", flags).GetValue(Nothing)
            Assert.Equal(1, DirectCast(tab.GetType().GetField("MainPanel").GetValue(tab), IMediaFileGrid).GetDisplayedFiles().Count)
        Finally
            searchBox.Text = ""
        End Try
    End Sub

    ''' <summary>
    ''' Album covers grouped under artist headers fill the rest of their last row with blank cells.
    ''' </summary>
    <Fact>
    Public Sub GroupedAlbumCoversFillTheirLastRow()
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Instance
        Dim groupBy As TagCode = Settings.LayoutConfiguration.ArtworkLayout.AlbumContentGroupBy
        Settings.LayoutConfiguration.ArtworkLayout.AlbumContentGroupBy = TagCode.Artist
        Try
            Dim tracks As List(Of MediaFile) = NewTracks("Alpha")
            tracks(0)(TagCode.Artist) = "Nora Field"
            tracks(0)(TagCode.Album) = "Dusk"
            GetType(MusicBeeMain).GetMethod("LoadCurrentTab", flags).Invoke(Nothing, {New ContentLocation(ContentType.Music), False, Nothing, Nothing, False, New ContentView(ContentLayout.Artwork), tracks.ToArray(), False})
            Dim tab As Object = GetType(MusicBeeMain).GetField("currentTab", flags).GetValue(Nothing)
            Dim panel As Object = tab.GetType().GetField("MainPanel").GetValue(tab)
            Dim cells As Integer = DirectCast(panel.GetType().GetField("headerFiles", flags).GetValue(panel), ICollection).Count
            Dim columns As Integer = DirectCast(panel, Control).Controls(0).GetType().GetProperty("ColumnsPerRow").GetValue(DirectCast(panel, Control).Controls(0))
            Assert.True(columns > 1)
            Assert.Equal(columns, cells)
        Finally
            Settings.LayoutConfiguration.ArtworkLayout.AlbumContentGroupBy = groupBy
            ' The tab goes back to a track list, which commands of the other test classes refresh.
            GetType(MusicBeeMain).GetMethod("LoadCurrentTab", flags).Invoke(Nothing, {New ContentLocation(ContentType.Music), False, Nothing, Nothing, False, New ContentView(), New MediaFile() {}, False})
        End Try
    End Sub

    ''' <summary>
    ''' Album covers grouped by file (Group By > Video) built with a filter mask show a thumbnail
    ''' for each included file only.
    ''' </summary>
    <Fact>
    Public Sub CoversGroupedByFileShowOnlyTheIncludedFiles()
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Instance
        Dim tab As Object = GetType(MusicBeeMain).GetField("currentTab", flags).GetValue(Nothing)
        Dim groupBy = DirectCast(tab.GetType().GetField("ArtworkPanelGroupBy").GetValue(tab), PictureFileGrouping())
        groupBy(ContentType.Music) = PictureFileGrouping.File
        Try
            GetType(MusicBeeMain).GetMethod("LoadCurrentTab", flags).Invoke(Nothing, {New ContentLocation(ContentType.Music), False, Nothing, Nothing, False, New ContentView(ContentLayout.Artwork), NewTracks("Alpha", "Bravo").ToArray(), False})
            Dim panel As Object = tab.GetType().GetField("MainPanel").GetValue(tab)
            DirectCast(panel, MusicBeeMain.IMainMediaFilePanel).BuildPanel(New BitArray({True, False}), 1)
            Dim cells = DirectCast(panel.GetType().GetField("headerFiles", flags).GetValue(panel), IEnumerable).Cast(Of Object)()
            Assert.Equal(1, cells.Count(Function(cell) cell.GetType().GetProperty("File").GetValue(cell) IsNot Nothing))
        Finally
            groupBy(ContentType.Music) = PictureFileGrouping.Album
            ' The tab goes back to a track list, which commands of the other test classes refresh.
            GetType(MusicBeeMain).GetMethod("LoadCurrentTab", flags).Invoke(Nothing, {New ContentLocation(ContentType.Music), False, Nothing, Nothing, False, New ContentView(), New MediaFile() {}, False})
        End Try
    End Sub

    ''' <summary>
    ''' With the tracks shown in place, a click on an album cover opens the expanded album panel
    ''' under its row, with the album's tracks laid out in it (one row each).
    ''' </summary>
    <Fact>
    Public Sub AlbumCoverClickShowsItsTracksInPlace()
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Instance
        Dim location As AlbumTracksDisplayLocation = Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelLocation
        Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelLocation = AlbumTracksDisplayLocation.InPlace
        Try
            Dim tracks As List(Of MediaFile) = NewTracks("Alpha", "Bravo")
            tracks.ForEach(Sub(track) track(TagCode.Album) = "Dusk")
            GetType(MusicBeeMain).GetMethod("LoadCurrentTab", flags).Invoke(Nothing, {New ContentLocation(ContentType.Music), False, Nothing, Nothing, False, New ContentView(ContentLayout.Artwork), tracks.ToArray(), False})
            Dim tab As Object = GetType(MusicBeeMain).GetField("currentTab", flags).GetValue(Nothing)
            Dim pictures As Control = DirectCast(tab.GetType().GetField("MainPanel").GetValue(tab), Control).Controls(0)
            Dim selectionOne As Object = [Enum].ToObject(pictures.GetType().GetNestedType("SelectionType", flags), 0)
            pictures.GetType().GetMethod("SelectPicture", flags).Invoke(pictures, {0, True, selectionOne, False})
            Dim expanded As Object = pictures.GetType().GetField("expandedPanel", flags).GetValue(pictures)
            Dim cells = DirectCast(expanded.GetType().GetField("Cells").GetValue(expanded), Array).Cast(Of Object)()
            Dim rows = cells.Where(Function(cell) cell.GetType().GetField("File").GetValue(cell) IsNot Nothing).Select(Function(cell) DirectCast(cell.GetType().GetField("Bounds").GetValue(cell), Rectangle)).ToList()
            Assert.Equal(2, rows.Count)
            Assert.True(rows(0).Height > 0 AndAlso rows(1).Top >= rows(0).Bottom)
        Finally
            Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelLocation = location
        End Try
    End Sub

    ''' <summary>
    ''' In the Artists view, with an album of the artist strip open and the strip scrolled on past
    ''' it, the expanded panel is laid out again (as on a resize) without an error.
    ''' </summary>
    <Fact>
    Public Sub ArtistStripScrolledPastTheOpenAlbumLaysOutAgain()
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public
        Dim location As AlbumTracksDisplayLocation = Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelLocation
        Dim autoColor As Boolean = Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.AutoColor
        Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelLocation = AlbumTracksDisplayLocation.InPlace
        Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.AutoColor = True
        ' A cover in the application data folder is read as it stands, with no thumbnail cache.
        Dim applicationData As FolderLocation = Settings.EnvironmentSettings.ApplicationDataPath
        Settings.EnvironmentSettings.ApplicationDataPath = New FolderLocation(Win32.NativeIO.FromSystemPath(IO.Path.GetTempPath()))
        Dim cover As String = IO.Path.Combine(IO.Path.GetTempPath(), "ViewsTests_cover.png")
        Using picture As New Bitmap(64, 64)
            Graphics.FromImage(picture).Clear(Color.Red)
            picture.Save(cover, Imaging.ImageFormat.Png)
        End Using
        Dim grouping As PictureFileGrouping() = Nothing
        Try
            Dim tracks As List(Of MediaFile) = NewTracks("One", "Two", "Three", "Four")
            For i As Integer = 0 To tracks.Count - 1
                tracks(i)(TagCode.Artist) = "Ana Berg"
                tracks(i)(TagCode.Album) = "Album " & (i + 1)
                tracks(i).Artwork.Add(New PictureInformation(PictureCategory.AlbumCover, "", PictureLocations.LinkToSource, New Url(Win32.NativeIO.FromSystemPath(cover)), Nothing))
            Next
            Dim tab As Object = GetType(MusicBeeMain).GetField("currentTab", flags).GetValue(Nothing)
            grouping = DirectCast(tab.GetType().GetField("ArtworkPanelGroupBy").GetValue(tab), PictureFileGrouping())
            grouping(ContentType.Music) = PictureFileGrouping.AlbumArtist
            GetType(MusicBeeMain).GetMethod("LoadCurrentTab", flags).Invoke(Nothing, {New ContentLocation(ContentType.Music), False, Nothing, Nothing, False, New ContentView(ContentLayout.VariableHeightArtwork), tracks.ToArray(), False})
            Dim pictures As Control = DirectCast(tab.GetType().GetField("MainPanel").GetValue(tab), Control).Controls(0)
            Dim selectionOne As Object = [Enum].ToObject(pictures.GetType().GetNestedType("SelectionType", flags), 0)
            pictures.GetType().GetMethod("SelectPicture", flags).Invoke(pictures, {0, True, selectionOne, False})
            Dim expanded As Object = pictures.GetType().GetField("expandedPanel", flags).GetValue(pictures)
            expanded.GetType().GetMethod("GotoItem", flags).Invoke(expanded, {tracks(0), False})
            expanded.GetType().GetField("artistPanelScrollOffset", flags).SetValue(expanded, 2)
            expanded.GetType().GetMethod("LoadSelectedFiles", flags).Invoke(expanded, {True, False, False})
        Finally
            Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelLocation = location
            Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.AutoColor = autoColor
            Settings.EnvironmentSettings.ApplicationDataPath = applicationData
            If grouping IsNot Nothing Then grouping(ContentType.Music) = Settings.LayoutConfiguration.ArtworkPictureGrouping(ContentType.Music)
        End Try
    End Sub

    ''' <summary>
    ''' The expanded album panel's settings with only a custom line 1 font: saved unchanged, the
    ''' font is kept.
    ''' </summary>
    <Fact>
    Public Sub ExpandedPanelSettingsSavedKeepACustomLineFont()
        Dim line1Font As Font = Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.Line1TextFont
        Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.Line1TextFont = New Font(FontFamily.GenericSansSerif, 11)
        Try
            Using editor As New ExpandedPanelSettingsEditor()
                editor.GetType().GetMethod("ApplySettings", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(editor, Nothing)
            End Using
            Assert.NotNull(Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.Line1TextFont)
        Finally
            Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.Line1TextFont = line1Font
        End Try
    End Sub

    ''' <summary>
    ''' A left panel hidden with View > Left Panel is kept hidden, at the index the settings read
    ''' it from, in the tabs the settings write on exit, so it stays hidden at the next start.
    ''' </summary>
    <Fact>
    Public Sub HiddenLeftPanelIsKeptForTheNextStart()
        window.InvokeCommand(ApplicationCommand.ViewToggleLeftPanel, Nothing)
        Try
            MusicBeeMain.OnApplicationClosing()
            Dim initialTabs = Settings.PanelConfiguration.MainForm.InitialTabs
            Assert.Equal(PanelDisplayState.Hide, initialTabs(Settings.PanelConfiguration.MainForm.InitialTabIndex).PanelsDisplayState(Side.Left))
        Finally
            window.InvokeCommand(ApplicationCommand.ViewToggleLeftPanel, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' A playlist shown in a tab (here the Now Playing list) numbers its tracks in the # column by
    ''' their place in the list.
    ''' </summary>
    <Fact>
    Public Sub PlaylistRankColumnNumbersTheTracks()
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static
        Dim location As New ContentLocation(ContentType.NowPlaying)
        GetType(MusicBeeMain).GetMethod("LoadCurrentTab", flags).Invoke(Nothing, {location, False, Nothing, Nothing, False, New ContentView(), NewTracks("Alpha", "Bravo").ToArray(), False})
        Dim tab As Object = GetType(MusicBeeMain).GetField("currentTab", flags).GetValue(Nothing)
        Dim list = DirectCast(tab.GetType().GetField("MainPanel").GetValue(tab), MediaListView)
        Dim rankColumn As Integer = Array.FindIndex(list.Settings.Fields, Function(field) field.Code = TagCode.Rank)
        Assert.True(rankColumn >= 0)
        Assert.Equal("2.", New Controls.ListView.ListViewSubItem(list, 1, rankColumn).Text)
    End Sub

    ''' <summary>
    ''' A playlist loaded in a tab without a search gets a # column wide enough for its numbers.
    ''' </summary>
    <Fact>
    Public Sub PlaylistRankColumnIsWideEnoughForItsNumbers()
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static
        GetType(MusicBeeMain).GetMethod("LoadCurrentTab", flags).Invoke(Nothing, {New ContentLocation(ContentType.NowPlaying), False, Nothing, Nothing, False, New ContentView(), NewTracks("Alpha", "Bravo").ToArray(), False})
        Dim tab As Object = GetType(MusicBeeMain).GetField("currentTab", flags).GetValue(Nothing)
        Dim list = DirectCast(tab.GetType().GetField("MainPanel").GetValue(tab), MediaListView)
        Dim rankColumn As Integer = Array.FindIndex(list.Settings.Fields, Function(field) field.Code = TagCode.Rank)
        Assert.True(list.Columns(rankColumn).Width >= TextRenderer.MeasureText("2.", list.Font).Width)
    End Sub

    ''' <summary>
    ''' Ticking Keep Columns Sized to Panel in the column header menu fits the shown list's columns
    ''' into the panel at once (nothing left to scroll sideways).
    ''' </summary>
    <Fact>
    Public Sub KeepColumnsSizedToPanelFitsTheColumnsAtOnce()
        Fonts.Initialise()
        Dim autoFit As Boolean = Settings.GuiSettings.AutoFitColumns
        Settings.GuiSettings.AutoFitColumns = False
        Try
            Using list As New MediaListView(PanelContainer.MainApplication, ControlClassId.Control)
                list.Size = New Size(300, 200)
                list.Settings = New MediaListViewSettings With {
                    .ListType = MediaListType.TrackDetail,
                    .Fields = {Fields.GetValue(TagCode.Title), Fields.GetValue(TagCode.Artist)},
                    .SortColumns = New ColumnSortOrder() {}}
                list.Settings.Fields(0).Width = 600
                list.UpdateConfiguration()
                GetType(MediaListView).GetMethod("keepColumnsSizedMenuItem_Click", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(list, {Nothing, EventArgs.Empty})
                Assert.True(list.Columns.Sum(Function(column) column.Width) <= list.ClientSize.Width)
            End Using
        Finally
            Settings.GuiSettings.AutoFitColumns = autoFit
        End Try
    End Sub

    ''' <summary>
    ''' The A to Z bar (View: Toggle Show AZ Bar) is placed at the side of the main panel, beside
    ''' the track list or album covers.
    ''' </summary>
    <Fact>
    Public Sub AzBarIsPlacedBesideTheMainPanelView()
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Instance
        Dim bar = DirectCast(GetType(MusicBeeMain).GetField("AzJumpBar", flags).GetValue(Nothing), Control)
        Assert.Same(GetType(MusicBeeMain).GetField("mainPanelHost", flags).GetValue(window), bar.Parent)
        Assert.Equal(DockStyle.Left, bar.Dock)
    End Sub

    ''' <summary>
    ''' The Sort By menu lists each defined sorting set that holds fields (Preferences >
    ''' Sorting/Grouping) by its fields, with its DefinedSortOrder as Tag, and ticks it as the order.
    ''' </summary>
    <Fact>
    Public Sub SortByMenuListsTheDefinedSortingSets()
        Dim sortSets As FieldSortOrder()() = DirectCast(DefinedSorting.CustomSortSet.Clone(), FieldSortOrder()())
        Try
            For index As Integer = 0 To 7
                DefinedSorting.CustomSortSet(index) = New FieldSortOrder() {}
            Next
            DefinedSorting.CustomSortSet(4) = {New FieldSortOrder(TagCode.Artist, SortOrder.Descending)}
            Using host As New ContextMenuStrip, menu As New MusicBeeMain.SortByContextMenuItem(Sub(sender, e) Return, Nothing, Nothing)
                host.Items.Add(menu)
                host.Show(0, 0)
                menu.ShowDropDown()
                Dim entries = menu.DropDownItems.OfType(Of ToolStripMenuItem)().Where(Function(item) item.Available)
                Assert.DoesNotContain(entries, Function(item) item.Text = "")
                Dim listed As ToolStripMenuItem = Assert.Single(entries, Function(item) item.Text = "Artist (Desc)")
                Assert.Equal(DefinedSortOrder.Custom5, listed.Tag)
                menu.SetCheckedState(DefinedSortOrder.Custom5)
                Assert.True(listed.Checked)
                host.Close()
            End Using
        Finally
            DefinedSorting.CustomSortSet = sortSets
        End Try
    End Sub

End Class
