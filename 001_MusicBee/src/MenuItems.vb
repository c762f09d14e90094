' Builds the "Search" submenu for a selected track or the playing track, covering artist,
' similar-artist, album and field filters, other-artist filters, web links and locate commands.
' UpdateFindItems must be called with the current selection before the menu is shown; it sets each
' item's text and stores in Tag the values each command reads. The "Locate in Playlist" submenu is
' filled only when it opens. A background thread finds matching playlists and posts a closure to
' the UI thread twice: first with ordinary playlists and a loading line, then with matching smart
' playlists added. FileStamp is a separate plain record of file attributes.
Imports System.Threading

Friend NotInheritable Class SearchMenuItem : Inherits ScreenAwareMenuItem

    ''' <summary>
    ''' Nothing when the menu belongs to no grid; in that case the playing track is used, and
    ''' mnuOpenWith receives the track directly.
    ''' </summary>
    Private mnuBase As IGridSource
    Private ReadOnly mnuFilterArtist As CommandMenuItem = New CommandMenuItem("", MusicBee.ApplicationCommand.GeneralSetFilter)
    Private ReadOnly mnuFindSimilarArtist As CommandMenuItem = New CommandMenuItem("", MusicBee.ApplicationCommand.GeneralFindSimilarArtist)
    ''' <summary>
    ''' Created only for a TrackListView owner or no owner; UpdateFindItems checks it for Nothing
    ''' before use.
    ''' </summary>
    Private ReadOnly mnuFilterAlbum As CommandMenuItem
    Private ReadOnly mnuFilterField As CommandMenuItem
    Private ReadOnly mnuOtherPeople As ScreenAwareMenuItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.FiMo", "Find Other Artists"))
    Private ReadOnly mnuOpenWith As ScreenAwareMenuItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.OpInWebBr", "Open in Web Browser:").Replace(":"c, " "c))
    Public ReadOnly SeparatorItem As New ToolStripSeparator
    Public ReadOnly LocatePlaylistItem As ScreenAwareMenuItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.ShowinPl", "Locate in Playlist"))
    Public ReadOnly mnuLocateTrack As CommandMenuItem = New CommandMenuItem(Localiser.GetText("Main.menu.LoinLi", "Locate in Library"), MusicBee.ApplicationCommand.GeneralLocateSelectedTrack)
    Public ReadOnly LocateExplorerItem As CommandMenuItem = New CommandMenuItem(Localiser.GetText("Main.menu.LiWE", "Locate in Windows Explorer"), MusicBee.ApplicationCommand.FileOpenWindowsExplorer)
    Private ReadOnly mnuDeviceComputerNode As CommandMenuItem = New CommandMenuItem(Localiser.GetText("Main.menu.LocinCN", "Locate in Computer Node"), MusicBee.ApplicationCommand.GeneralLocateInComputerSelectedTrack)
    ''' <summary>
    ''' Shared by every instance, so opening a new drop-down aborts a load started by any earlier
    ''' one.
    ''' </summary>
    Private Shared LoaderThread As Thread

    ' -------------------------------------------------------------------------------------------------------------
    Sub New(Optional owner As IGridSource = Nothing)

        MyBase.New(Localiser.GetText("Main.menu.Search", "Search"))

        mnuBase = owner
        DropDown.SuspendLayout()
        DropDownItems.AddRange(New ToolStripItem() {mnuFilterArtist, mnuFindSimilarArtist})

        If owner Is Nothing OrElse TypeOf owner Is TrackListView Then
            mnuFilterAlbum = New CommandMenuItem("", MusicBee.ApplicationCommand.GeneralSetFilter)
            DropDownItems.Add(mnuFilterAlbum)
        End If

        mnuFilterField = New CommandMenuItem("", MusicBee.ApplicationCommand.GeneralSetFilter)
        ' A placeholder child makes LocatePlaylistItem a submenu; its real entries are created
        ' when it opens.
        LocatePlaylistItem.DropDownItems.Add(New ToolStripSeparator)

        WebLinksMenu.AddWebLinksToDropDown(mnuOpenWith)

        ' This order defines the menu: field filter, other artists, web links, then the locate
        ' commands after separators.
        DropDownItems.AddRange(New ToolStripItem() {mnuFilterField, mnuOtherPeople, New ToolStripSeparator, mnuOpenWith, SeparatorItem, LocatePlaylistItem, New ToolStripSeparator, mnuLocateTrack, LocateExplorerItem, mnuDeviceComputerNode})
        DropDown.ResumeLayout()
        AddHandler LocatePlaylistItem.DropDownOpening, AddressOf mnuInPlaylist_DropdownOpening
    End Sub

    ' -------------------------------------------------------------------------------------------------------------
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        ' Drops the grid reference before base disposal.
        mnuBase = Nothing

        MyBase.Dispose(disposing)
    End Sub

    ' -------------------------------------------------------------------------------------------------------------
    Public Sub UpdateFindItems(ByVal tracks As IList(Of MediaFile), ByVal field As MusicBee.Media.TagCode, ByVal value As String, ByVal layout As TagLayoutInfo)

        Dim filterField As MusicBee.Media.TagCode
        Dim track As MediaFile
        Dim fieldValue As String
        ' Shortened once for the artist and similar-artist texts; the Tags keep value whole.
        Dim displayValue = TextUtilities.TruncateForMenu(value)

        ' artist filter
        mnuFilterArtist.Text = String.Format(Localiser.GetText("Main.menu.FAiL.2", "Find Artist '{0}'"), displayValue)
        ' Filter commands read a {field, value} pair from Tag, and an empty value disables both
        ' artist items.
        mnuFilterArtist.Tag = New Object() {field, value}
        mnuFilterArtist.Enabled = CBool(value.Length > 0)

        ' find similar artist
        mnuFindSimilarArtist.Text = String.Format(Localiser.GetText("Main.menu.FSimiL", "Find Similar '{0}'"), displayValue)
        mnuFindSimilarArtist.Tag = value
        mnuFindSimilarArtist.Enabled = CBool(value.Length > 0)

        If tracks.Count = 0 Then
            ' An empty selection uses a blank MediaFile, so the code below always has a track to
            ' read.
            track = New MediaFile
        Else
            track = tracks(0)
        End If

        ' filter by album
        If mnuFilterAlbum Is Nothing Then
            ' Without an album item, the field filter starts as Title.
            filterField = MusicBee.Media.TagCode.Title
        Else

            Dim albumValue = track.GetTagValue(MusicBee.Media.TagCode.Album)
            mnuFilterAlbum.Text = String.Format(Localiser.GetText("Main.menu.FAiL.4", "Find Album '{0}'"), TextUtilities.TruncateForMenu(albumValue))
            mnuFilterAlbum.Visible = albumValue.Length > 0

            ' The filter condition uses tag code 108 with the track's album key, while
            ' CustomDescription holds a condition on tag code 30 with the album text.
            Dim criteria As PlaylistCriteria = New PlaylistCriteria(New TagCondition(CType(108, MusicBee.Media.TagCode), track.GetAlbumKey().ToString()))
            criteria.CustomDescription = New TagCondition(CType(30, MusicBee.Media.TagCode), albumValue).ToString()
            mnuFilterAlbum.Tag = New Object() {criteria}
            ' The layout's code picks the field, and with no layout the field is Genre.
            filterField = If(layout Is Nothing, MusicBee.Media.TagCode.Genre, layout.Code)
        End If

        ' filter by current field
        If filterField = MusicBee.Media.TagCode.Title AndAlso tracks.Count > 1 Then
            ' With more than one track selected, Title becomes None, which hides the field item
            ' below.
            filterField = MusicBee.Media.TagCode.None
        End If
        fieldValue = track.GetDisplayValue(filterField)

        Dim showField As Boolean = False

        Select Case filterField

            ' None, Artist, Album and AlbumArtist do nothing here, so showField stays False and no
            ' field item is shown.
            Case MusicBee.Media.TagCode.None, MusicBee.Media.TagCode.Artist, MusicBee.Media.TagCode.Album, MusicBee.Media.TagCode.AlbumArtist

            Case Else

                ' Other fields need a non-empty value and the Filterable flag. For example, with
                ' no layout the field is Genre, and a genre of "Rock" shows "Find {1} 'Rock'" with
                ' the TagCache tag name as {1}.
                If fieldValue.Length <> 0 AndAlso (TagCache.GetTagInfo(filterField).ves And TagFlags.Filterable) <> 0 Then
                    showField = True
                End If
        End Select

        If Not showField Then
            ' hide filter by field
            mnuFilterField.Visible = False
        Else
            mnuFilterField.Visible = True
            ' Tag keeps the raw value; the formatting below changes only the displayed text.
            mnuFilterField.Tag = New Object() {filterField, fieldValue}

            If filterField = MusicBee.Media.TagCode.Rating Then
                ' An aega() of -1 shows "no stars"; otherwise the "5" in the localised text is
                ' replaced by FormatStarRating of that value.
                If track.aega() = -1 Then
                    fieldValue = Localiser.GetText("Main.menu.Nost", "no stars")
                Else
                    fieldValue = Localiser.GetText("Main.menu.5st", "5 stars").Replace("5", TextUtilities.FormatStarRating(track.aega()))
                End If

            Else
                fieldValue = TextUtilities.TruncateForMenu(fieldValue)
            End If
            mnuFilterField.Text = String.Format(Localiser.GetText("Main.menu.FMiL", "Find {1} '{0}'"), fieldValue, TagCache.GetTagName(filterField))
        End If

        ' other artists filter
        Dim cache As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {value}

        mnuOtherPeople.DropDown.SuspendLayout()
        mnuOtherPeople.DropDownItems.Clear()

        For Each t In tracks

            For Each artistName In t.GetArtistNameList()

                ' HashSet.Add returns False for a name already seen, so each artist appears once
                ' across all tracks.
                If cache.Add(artistName) Then
                    Dim wd As CommandMenuItem = New CommandMenuItem(TextUtilities.TruncateForMenu(artistName), MusicBee.ApplicationCommand.GeneralSetFilter)
                    wd.Tag = New Object() {MusicBee.Media.TagCode.ArtistPeople, artistName}
                    mnuOtherPeople.DropDownItems.Add(wd)
                End If
            Next
        Next

        mnuOtherPeople.DropDown.ResumeLayout()
        ' Hidden when no other artist was found.
        mnuOtherPeople.Visible = mnuOtherPeople.DropDownItems.Count > 0

        ' web searches
        If mnuBase Is Nothing Then
            ' Set only when there is no grid owner.
            mnuOpenWith.Tag = track
        End If
        mnuLocateTrack.Tag = track
        LocateExplorerItem.Tag = track.Path
        mnuDeviceComputerNode.Tag = track
    End Sub

    ' -------------------------------------------------------------------------------------------------------------
    Private Sub mnuInPlaylist_DropdownOpening(ByVal sender As Object, ByVal e As EventArgs)

        Dim track As MediaFile = Nothing
        Dim sp As IList(Of MediaFile)

        ' Without a grid owner, the track comes from PlaybackService.ajhh(). With one, the track
        ' is the first entry of the owner's returned list, and an empty list leaves track Nothing,
        ' so nothing is rebuilt.
        If mnuBase Is Nothing Then
            track = PlaybackService.ajhh()

        Else
            sp = mnuBase.__naf6505df8ace47c64dc95b35()

            If sp.Count > 0 Then
                track = sp(0)
            End If
        End If

        ' -------------------------------------------------------------------------------------------------------------
        If track IsNot Nothing Then

            ' The loader thread fills this list and the UI closure reads it; a Nothing entry marks
            ' the boundary before the smart playlists.
            Dim dropDownMenus As New List(Of PlaylistFile)
            Dim uiHandlerFunc As MethodInvoker = Sub()
                                                     ' The rebuild is skipped if the drop-down was closed
                                                     ' before the results arrived.
                                                     If LocatePlaylistItem.DropDown.Visible Then
                                                         Dim items As ToolStripItemCollection = LocatePlaylistItem.DropDownItems
                                                         LocatePlaylistItem.DropDown.SuspendLayout()
                                                         items.Clear()

                                                         If dropDownMenus.Count = 0 Then
                                                             items.Add(New ScreenAwareMenuItem(Localiser.GetText("Main.msg.NoPlaylists", "No Playlists")))

                                                         Else
                                                             For i = 0 To dropDownMenus.Count - 1
                                                                 Dim pl As PlaylistFile = dropDownMenus(i)

                                                                 ' The Nothing marker becomes a separator unless no
                                                                 ' items exist yet. While it is the last entry, a
                                                                 ' loading line is added too, because smart playlists
                                                                 ' are not known yet.
                                                                 If pl Is Nothing Then

                                                                     If items.Count > 0 Then
                                                                         items.Add(New ToolStripSeparator)
                                                                     End If

                                                                     If i = dropDownMenus.Count - 1 Then
                                                                         items.Add(New ScreenAwareMenuItem(Localiser.LoadingText))
                                                                     End If
                                                                 Else
                                                                     Dim path As FilePath2 = pl.GetPath()
                                                                     ' Names are shown relative to AppState.AppHost.hxn,
                                                                     ' with the part from the last dot removed and &
                                                                     ' doubled so it is not read as a mnemonic; for
                                                                     ' example, "Rock & Roll.xml" shows as "Rock & Roll".
                                                                     path = path.GetRelativeTo(AppState.AppHost.hxn)
                                                                     Dim name As String = path.GetRaw()
                                                                     name = name.Substring(0, name.LastIndexOf("."c))
                                                                     ' The command receives the playlist and the track
                                                                     ' path in its argument array.
                                                                     items.Add(New CommandMenuItem(name.Replace("&", "&&"), MusicBee.ApplicationCommand.GeneralLocateFileInPlaylist, MenuCommandFlags.None, New Object() {pl, track.Path}))
                                                                 End If
                                                             Next

                                                         End If

                                                         LocatePlaylistItem.DropDown.ResumeLayout()
                                                     End If
                                                 End Sub

            ' -------------------------------------------------------------------------------------------------------------
            For j = LocatePlaylistItem.DropDownItems.Count - 1 To 0 Step -1
                LocatePlaylistItem.DropDownItems(j).Dispose()
            Next
            LocatePlaylistItem.DropDownItems.Clear()
            LocatePlaylistItem.DropDownItems.Add(New ScreenAwareMenuItem(Localiser.LoadingText))

            ' -------------------------------------------------------------------------------------------------------------
            If LoaderThread IsNot Nothing AndAlso LoaderThread.IsAlive Then LoaderThread.Abort()
            LoaderThread = New Thread(Sub()
                                          Try
                                              ' Playlists that contain the track, sorted with
                                              ' ItemOrderComparer.
                                              Dim playLists As List(Of PlaylistFile) = AppState.AppHost.hzw(track, False)

                                              If playLists IsNot Nothing Then

                                                  dropDownMenus.AddRange(playLists)
                                                  dropDownMenus.Sort(New ItemOrderComparer)
                                              End If

                                              ' Appends the marker, then shows the first result:
                                              ' the ordinary playlists plus the loading line.
                                              dropDownMenus.Add(Nothing)
                                              Program.InvokeOnUi(uiHandlerFunc)

                                              Dim smart As New List(Of PlaylistFile)
                                              ' Second pass over all playlists from hzn(), keeping
                                              ' the smart playlists whose CanContainTrack accepts
                                              ' the track.
                                              For Each pl In AppState.AppHost.hzn()

                                                  If TypeOf pl Is SmartPlaylist2 AndAlso pl.CanContainTrack(track) Then
                                                      smart.Add(pl)
                                                  End If
                                              Next

                                              If smart.Count = 0 Then
                                                  ' With no smart matches the marker is removed, so
                                                  ' the final list shows neither separator nor loading
                                                  ' line.
                                                  dropDownMenus.RemoveAt(dropDownMenus.Count - 1)
                                              Else
                                                  smart.Sort(New ItemOrderComparer)
                                                  ' Smart playlists follow the marker, which is no
                                                  ' longer last and so shows only as a separator.
                                                  dropDownMenus.AddRange(smart)
                                              End If

                                              ' Second update with the final list; any exception
                                              ' in the loader ends it with no further updates.
                                              Program.InvokeOnUi(uiHandlerFunc)

                                          Catch ex As Exception

                                          End Try
                                      End Sub)
            LoaderThread.Start()
        End If
    End Sub
End Class

' -------------------------------------------------------------------------------------------------------------
Friend NotInheritable Class FileStamp
    ''' <summary>
    ''' Plain holder for whether a file exists, plus its length and its creation and modification
    ''' times.
    ''' </summary>
    Public Exists As Boolean
    Public Length As Long
    Public Created As DateTime
    Public Modified As DateTime
End Class
