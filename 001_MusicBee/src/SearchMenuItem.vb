''' <summary>
''' Builds a "Search..." context submenu whose items carry command IDs and Tag payloads. The
''' constructor lays out the fixed items once. Initialise must run before each showing to refresh
''' captions, enabled or visible state and tags from the given artist and the first file. The
''' playlist submenu is filled only when it opens, from the parent grid's selection or, with no
''' parent, from the playing track.
''' </summary>
Friend NotInheritable Class SearchMenuItem : Inherits Controls.CustomToolStripMenuItem
    ''' <summary>
    ''' This may be Nothing. It decides whether the album and same-field items exist, and where the
    ''' playlist submenu gets its track.
    ''' </summary>
    Private parent As IMediaFileGrid

    Public ReadOnly FindArtistMenuItem As New ToolStripCommandItem(String.Empty, ApplicationCommand.GeneralSetFilter)
    Public ReadOnly FindSimilarArtistMenuItem As New ToolStripCommandItem(String.Empty, ApplicationCommand.GeneralFindSimilarArtist)
    ''' <summary>
    ''' These two stay Nothing unless the constructor creates them, so Initialise checks
    ''' FindAlbumMenuItem before touching either.
    ''' </summary>
    Public ReadOnly FindAlbumMenuItem As ToolStripCommandItem
    Public ReadOnly FindSameMenuItem As ToolStripCommandItem
    Public ReadOnly LocateInPlaylistsSeparator As New ToolStripSeparator
    Public ReadOnly LocateInPlaylistsMenuItem As New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.ShowinPl", "Locate in Playlist"))
    Public ReadOnly LocateInLibraryMenuItem As New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.LoinLi", "Locate in Library"), ApplicationCommand.GeneralLocateSelectedTrack)
    Public ReadOnly LocateInWindowsExplorerMenuItem As New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.LiWE", "Locate in Windows Explorer"), ApplicationCommand.FileOpenWindowsExplorer)
    Public ReadOnly LocateInComputerNodeMenuItem As New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.LocinCN", "Locate in Computer Node"), ApplicationCommand.GeneralLocateInComputerSelectedTrack)

    Public Sub New(Optional parent As IMediaFileGrid = Nothing)
        MyBase.New(Localisation.GetTranslation("Main.menu.Search", "Search..."))
        Me.parent = parent

        Me.DropDown.SuspendLayout()
        Me.DropDownItems.AddRange(New ToolStripItem() {Me.FindArtistMenuItem, Me.FindSimilarArtistMenuItem})
        ' Only a missing parent or a MediaListView parent gets the album and same-field items;
        ' other grid types get neither.
        If parent Is Nothing OrElse TypeOf parent Is MediaListView Then
            Me.FindAlbumMenuItem = New ToolStripCommandItem(String.Empty, ApplicationCommand.GeneralSetFilter)
            Me.FindSameMenuItem = New ToolStripCommandItem(String.Empty, ApplicationCommand.GeneralSetFilter)
            Me.DropDownItems.AddRange(New ToolStripItem() {Me.FindAlbumMenuItem, Me.FindSameMenuItem})
        End If

        ' This placeholder gives the item a child, so it acts as a submenu and can raise
        ' DropDownOpening, where it is filled.
        Me.LocateInPlaylistsMenuItem.DropDownItems.Add(New ToolStripSeparator)
        Me.DropDownItems.AddRange(New ToolStripItem() {Me.LocateInPlaylistsSeparator, Me.LocateInPlaylistsMenuItem, New ToolStripSeparator, _
                                                         Me.LocateInLibraryMenuItem, Me.LocateInWindowsExplorerMenuItem, Me.LocateInComputerNodeMenuItem})
        Me.DropDown.ResumeLayout()

        AddHandler Me.LocateInPlaylistsMenuItem.DropDownOpening, AddressOf ShowInPlaylistsMenuItem_DropDownOpening
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        Me.parent = Nothing
        MyBase.Dispose(disposing)
    End Sub

    Public Sub Initialise(files As IList(Of Media.MediaFile), artistField As Media.TagCode, artistName As String, Optional mouseHitInfo As FieldHitInfo = Nothing)
        Dim artist As String = StringHelper.GetToolbarText(artistName)
        Me.FindArtistMenuItem.Text = String.Format(Localisation.GetTranslation("Main.menu.FAiL.2", "Find Artist '{0}'"), artist)
        ' The Tag is a field code followed by a value, the same shape used by the album and
        ' same-field items, which share the GeneralSetFilter command.
        Me.FindArtistMenuItem.Tag = New Object() {artistField, artistName}
        ' An empty name disables both artist items, but their captions are still set.
        Me.FindArtistMenuItem.Enabled = artistName.Length > 0
        Me.FindSimilarArtistMenuItem.Text = String.Format(Localisation.GetTranslation("Main.menu.FSimiL", "Find Similar '{0}'"), artist)
        Me.FindSimilarArtistMenuItem.Tag = artistName
        Me.FindSimilarArtistMenuItem.Enabled = artistName.Length > 0

        ' With no files a new empty MediaFile is used, so the reads below need no null checks.
        Dim file As Media.MediaFile = If(files.Count = 0, _
                                       New Media.MediaFile(), _
                                       files(0))

        If Me.FindAlbumMenuItem IsNot Nothing Then
            Dim album As String = file(Media.TagCode.Album)
            Me.FindAlbumMenuItem.Text = String.Format(Localisation.GetTranslation("Main.menu.FAiL.4", "Find Album '{0}'"), StringHelper.GetToolbarText(album))
            Me.FindAlbumMenuItem.Visible = album.Length > 0
            Me.FindAlbumMenuItem.Tag = New Object() {Media.TagCode.Album, album}

            Dim field As Media.TagCode = If(mouseHitInfo Is Nothing, _
                                                  Media.TagCode.Genre, _
                                                  mouseHitInfo.Field)
            Dim fieldValue As String = file.FilterValue(field)
            ' The item is hidden for Artist, Album, AlbumArtist and Title, for an empty value, or
            ' when the field's supported operations lack FilterSearch. Without hit info the field
            ' checked is Genre.
            If field = Media.TagCode.Artist OrElse field = Media.TagCode.Album OrElse field = Media.TagCode.AlbumArtist OrElse field = Media.TagCode.Title _
                OrElse fieldValue.Length = 0 _
                OrElse (Media.Fields.GetValue(field).SupportedOperations And Media.FieldOperations.FilterSearch) = 0 Then
                Me.FindSameMenuItem.Visible = False
            Else
                Me.FindSameMenuItem.Visible = True
                ' The Tag keeps the raw filter value; only the caption below is reworded.
                Me.FindSameMenuItem.Tag = New Object() {field, fieldValue}
                If field = Media.TagCode.Rating Then
                    ' A rating of -1 reads "no stars". Any other rating replaces the "5" inside
                    ' the translated "5 stars" text, so the translation keeps its own word order.
                    If file.Rating = -1 Then
                        fieldValue = Localisation.GetTranslation("Main.menu.Nost", "no stars")
                    Else
                        fieldValue = Localisation.GetTranslation("Main.menu.5st", "5 stars").Replace("5", StringHelper.GetRating1To5String(file.Rating))
                    End If
                Else
                    fieldValue = StringHelper.GetToolbarText(fieldValue)
                End If
                ' Argument {0} is the value and {1} is the field's display title, so translations
                ' can put them in either order.
                Me.FindSameMenuItem.Text = String.Format(Localisation.GetTranslation("Main.menu.FMiL", "Find {1} '{0}'"), fieldValue, Media.Fields.GetDisplayTitle(field))
            End If
        End If

        ' Library and Computer Node receive the file itself; Explorer receives only its Url.
        Me.LocateInLibraryMenuItem.Tag = file
        Me.LocateInWindowsExplorerMenuItem.Tag = file.Url
        Me.LocateInComputerNodeMenuItem.Tag = file
    End Sub

    Private Sub ShowInPlaylistsMenuItem_DropDownOpening(sender As Object, e As EventArgs)
        ' Without a parent, this uses the playing track and does nothing if none is playing. With
        ' a parent, only the first selected file is used, and an empty selection leaves the
        ' submenu as it was.
        If parent Is Nothing Then
            If Media.Player.CurrentMedia IsNot Nothing Then
                Media.PlaylistHelper.SetShowInPlaylistsMenu(Media.Player.CurrentMedia, Me.LocateInPlaylistsMenuItem)
            End If
        Else
            Dim files As IList(Of Media.MediaFile) = parent.GetSelectedFiles()
            If files.Count > 0 Then
                Media.PlaylistHelper.SetShowInPlaylistsMenu(files(0), Me.LocateInPlaylistsMenuItem)
            End If
        End If
    End Sub
End Class
