' Adds web-search links to a context menu or to a menu item's drop-down: five fixed sites followed
' by 14 custom slots whose Tag values run from 45 to 58. Each opening event refreshes the custom
' slots from AppSettings2.NetworkSettings. Every click reads the shared _currentTrack to build a
' URL and passes it to Browser.pyy. Only the drop-down path sets _currentTrack here.
Imports MusicBee.Media

Friend NotInheritable Class WebLinksMenu
    Public Shared _currentTrack As MediaFile
    ''' <summary>
    ''' When False, configured custom links stay hidden too; unconfigured ones are hidden either
    ''' way.
    ''' </summary>
    Public Shared _linksVisible As Boolean = True

    Public Shared Sub AddWebLinksToMenu(ByVal menu As PlacedContextMenu)
        menu.SuspendLayout()
        ' The disabled label acts as a heading, and the "-   " prefix indents the items beneath
        ' it.
        Dim header As New ToolStripLabel(Localiser.GetText("Main.menu.OpInWebBr", "Open in Web Browser:")) With {.Enabled = False}
        menu.Items.Add(header)
        AddLinkItems(menu.Items, "-   ")
        menu.ResumeLayout()
        AddHandler menu.Opening, AddressOf Menu_Opening
    End Sub

    Private Shared Sub Menu_Opening(ByVal sender As Object, ByVal e As EventArgs)
        UpdateCustomLinks(DirectCast(sender, PlacedContextMenu).Items, "-   ")
    End Sub

    Public Shared Sub AddWebLinksToDropDown(ByVal menuItem As ScreenAwareMenuItem)
        AddLinkItems(menuItem.DropDownItems, "")
        AddHandler menuItem.DropDownOpening, AddressOf MenuItem_DropDownOpening
    End Sub

    Private Shared Sub MenuItem_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs)
        Dim menuItem As ScreenAwareMenuItem = DirectCast(sender, ScreenAwareMenuItem)
        ' A MediaFile in the item's Tag takes priority, and otherwise the first selected track is
        ' used. With neither, _currentTrack stays Nothing and the custom items keep their previous
        ' state.
        _currentTrack = TryCast(menuItem.Tag, MediaFile)
        If _currentTrack Is Nothing Then
            Dim tracks As List(Of MediaFile) = Program.GetSelectedTracks(ContentType.Default)
            If tracks IsNot Nothing AndAlso tracks.Count > 0 Then
                _currentTrack = tracks(0)
            End If
        End If
        If _currentTrack IsNot Nothing Then
            UpdateCustomLinks(menuItem.DropDownItems, "")
        End If
    End Sub

    Private Shared Sub AddLinkItems(ByVal items As ToolStripItemCollection, ByVal prefix As String)
        Dim i As Integer
        Dim wikipedia As New ScreenAwareMenuItem(prefix & "Wikipedia", New EventHandler(AddressOf LinkItem_Click), ArtworkSourceKind.Wikipedia)
        ' Shown only when the language code isn't "en" (ignoring case), since the plain Wikipedia
        ' link already uses that language's subdomain.
        Dim wikipediaEnglish As New ScreenAwareMenuItem(prefix & "Wikipedia (EN)", New EventHandler(AddressOf LinkItem_Click), ArtworkSourceKind.WikipediaEnglish) With {.Visible = String.Compare(AppEnvironment.LanguageCode, "en", StringComparison.OrdinalIgnoreCase) <> 0}
        Dim lastFm As New ScreenAwareMenuItem(prefix & "Last.fm", New EventHandler(AddressOf LinkItem_Click), ArtworkSourceKind.LastFm)
        Dim youTube As New ScreenAwareMenuItem(prefix & "YouTube", New EventHandler(AddressOf LinkItem_Click), ArtworkSourceKind.YouTube)
        Dim songFacts As New ScreenAwareMenuItem(prefix & "Song Facts", New EventHandler(AddressOf LinkItem_Click), ArtworkSourceKind.Songfacts)
        items.AddRange(New ToolStripItem() {wikipedia, wikipediaEnglish, lastFm, youTube, songFacts})
        ' The 14 custom slots go last with empty text, and UpdateCustomLinks fills in their text
        ' and visibility when the menu opens.
        For i = 0 To 13
            items.Add(New ScreenAwareMenuItem("", New EventHandler(AddressOf LinkItem_Click), CType(45 + i, ArtworkSourceKind)))
        Next
    End Sub

    Private Shared Sub UpdateCustomLinks(ByVal items As ToolStripItemCollection, ByVal prefix As String)
        ' Assumes the custom slots are the last 14 items. For example, a context menu with the
        ' heading, five fixed links and 14 slots has 20 items, so firstIndex is 6.
        Dim firstIndex As Integer = items.Count - 1 - 13
        For i As Integer = 0 To 13
            Dim index As Integer = firstIndex + i
            ' A slot shows only when both its name and its URL are set.
            If String.IsNullOrEmpty(AppSettings2.NetworkSettings.CustomLinkNames(i)) OrElse String.IsNullOrEmpty(AppSettings2.NetworkSettings.CustomLinks(i)) Then
                items(index).Visible = False
            Else
                items(index).Visible = _linksVisible
                items(index).Text = prefix & AppSettings2.NetworkSettings.CustomLinkNames(i)
            End If
        Next
    End Sub

    Private Shared Sub LinkItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim kind As ArtworkSourceKind = CType(DirectCast(sender, ScreenAwareMenuItem).Tag, ArtworkSourceKind)
        Dim url As FilePath2 = Nothing
        If _currentTrack IsNot Nothing Then
            Dim artist As String = _currentTrack.GetPrimaryArtistKey()
            Select Case kind
                Case ArtworkSourceKind.Wikipedia
                    ' The artist key is percent-encoded by Uri.EscapeDataString.
                    url = CType("http://" & AppEnvironment.LanguageCode & ".wikipedia.org/wiki/Special:Search?search=" & Uri.EscapeDataString(artist), FilePath2)
                Case ArtworkSourceKind.WikipediaEnglish
                    url = CType("http://en.wikipedia.org/wiki/Special:Search?search=" & Uri.EscapeDataString(artist), FilePath2)
                Case ArtworkSourceKind.YouTube
                    url = CType("http://www.youtube.com/results?search_query=" & Uri.EscapeDataString(artist), FilePath2)
                Case ArtworkSourceKind.LastFm
                    url = CType("http://www.last.fm/music/" & Uri.EscapeDataString(artist), FilePath2)
                Case ArtworkSourceKind.Songfacts
                    ' Songfacts searches by the track title rather than the artist.
                    url = New FilePath2("https://www.songfacts.com/search/songs/" & Uri.EscapeDataString(_currentTrack.GetTagValue(TagCode.Title)))
                Case CType(45, ArtworkSourceKind) To CType(58, ArtworkSourceKind)
                    ' The Tag maps back to the custom link array; for example, Tag 47 uses
                    ' CustomLinks(2), formatted against the track by NamingTemplate.FormatUri.
                    url = CType(NamingTemplate.FormatUri(_currentTrack, AppSettings2.NetworkSettings.CustomLinks(CInt(kind) - 45)), FilePath2)
            End Select
            Browser.pyy(url, True)
        End If
    End Sub
End Class
