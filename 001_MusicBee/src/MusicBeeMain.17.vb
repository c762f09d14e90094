Imports MusicBee.Controls
Imports MusicBee.Media

Partial Friend NotInheritable Class MusicBeeMain
    Inherits MusicBee.Controls.Form
    Implements MusicBeeParentWindow, IHeaderPanel, IMessageFilter

    ''' <summary>
    ''' The Sort By menu of the main panel views. Its entries sit at fixed positions that the
    ''' views address by index: 0 playlist order (Rank), 1 the column sort (None), 2 a separator,
    ''' then the predefined orders, 10 Random, a separator and Descending. Each entry's Tag is its
    ''' DefinedSortOrder and it calls clickHandler.
    ''' </summary>
    Friend NotInheritable Class SortByContextMenuItem
        Inherits CustomToolStripMenuItem

        Private Shared ReadOnly predefinedOrders As DefinedSortOrder() = {DefinedSortOrder.ArtistAlbum, DefinedSortOrder.ArtistYearAlbum, DefinedSortOrder.Album, DefinedSortOrder.YearArtistAlbum, DefinedSortOrder.YearAlbum, DefinedSortOrder.GenreArtistAlbum, DefinedSortOrder.Title}
        Private ReadOnly descendingMenuItem As CustomToolStripMenuItem

        Public Sub New(openingHandler As EventHandler, clickHandler As EventHandler, tag As Object)
            MyBase.New(Localisation.GetTranslation("Main.menu.SortBy", "Sort By"))
            Me.Tag = tag
            DropDownItems.Add(New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.PlOrd", "Playlist Order"), clickHandler, DefinedSortOrder.Rank))
            DropDownItems.Add(New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.ColSo", "Column Sort Order"), clickHandler, DefinedSortOrder.None))
            DropDownItems.Add(New ToolStripSeparator)
            For Each order As DefinedSortOrder In predefinedOrders
                DropDownItems.Add(New CustomToolStripMenuItem(GetSortOrderText(order), clickHandler, order))
            Next
            DropDownItems.Add(New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.Random", "Random"), clickHandler, DefinedSortOrder.Random))
            DropDownItems.Add(New ToolStripSeparator)
            descendingMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.Descend", "Descending"), clickHandler, DefinedSortOrder.Descending)
            DropDownItems.Add(descendingMenuItem)
            AddHandler DropDownOpening, openingHandler
        End Sub

        Private Shared Function GetSortOrderText(order As DefinedSortOrder) As String
            Select Case order
                Case DefinedSortOrder.ArtistAlbum : Return Fields.GetDisplayTitle(TagCode.Artist) & " / " & Fields.GetDisplayTitle(TagCode.Album)
                Case DefinedSortOrder.ArtistYearAlbum : Return Fields.GetDisplayTitle(TagCode.Artist) & " / " & Fields.GetDisplayTitle(TagCode.YearOnly) & " / " & Fields.GetDisplayTitle(TagCode.Album)
                Case DefinedSortOrder.Album : Return Fields.GetDisplayTitle(TagCode.Album)
                Case DefinedSortOrder.YearArtistAlbum : Return Fields.GetDisplayTitle(TagCode.YearOnly) & " / " & Fields.GetDisplayTitle(TagCode.Artist) & " / " & Fields.GetDisplayTitle(TagCode.Album)
                Case DefinedSortOrder.YearAlbum : Return Fields.GetDisplayTitle(TagCode.YearOnly) & " / " & Fields.GetDisplayTitle(TagCode.Album)
                Case DefinedSortOrder.GenreArtistAlbum : Return Fields.GetDisplayTitle(TagCode.Genre) & " / " & Fields.GetDisplayTitle(TagCode.Artist) & " / " & Fields.GetDisplayTitle(TagCode.Album)
                Case Else : Return Fields.GetDisplayTitle(TagCode.Title)
            End Select
        End Function

        ''' <summary>Ticks the entry of order (without its Descending flag) and Descending.</summary>
        Public Sub SetCheckedState(order As DefinedSortOrder)
            Dim baseOrder As DefinedSortOrder = order And Not DefinedSortOrder.Descending
            For Each item As ToolStripItem In DropDownItems
                Dim menuItem = TryCast(item, ToolStripMenuItem)
                If menuItem Is Nothing OrElse menuItem Is descendingMenuItem Then Continue For
                menuItem.Checked = (CType(menuItem.Tag, DefinedSortOrder) = baseOrder)
            Next
            descendingMenuItem.Checked = (order And DefinedSortOrder.Descending) <> 0
            descendingMenuItem.Enabled = baseOrder <> DefinedSortOrder.None
        End Sub

        ''' <summary>
        ''' Shows the entries a track list offers: playlist order only for playlists, and the
        ''' column sort named after the sort fields.
        ''' </summary>
        Public Sub Initialise(settings As MediaListViewSettings, sortFields As List(Of FieldSortOrder))
            DropDownItems(0).Visible = settings.ContentIsPlaylist
            DropDownItems(2).Visible = True
            If sortFields IsNot Nothing AndAlso sortFields.Count > 0 Then
                DropDownItems(1).Text = String.Join(" / ", sortFields.Select(Function(f) Fields.GetDisplayTitle(f.Field)))
            End If
            SetCheckedState(settings.SortOverride)
        End Sub
    End Class

    ''' <summary>
    ''' The panel of the window that holds an element of classId, as the layout places it.
    ''' </summary>
    Private Shared Function TryFindControl(classId As ControlClassId, ByRef panelId As ApplicationPanelId) As Boolean
        panelId = LayoutConfiguration.GetPanel(classId)
        Return panelId <> ApplicationPanelId.None AndAlso panels(CInt(panelId)) IsNot Nothing
    End Function

    Partial Private Class MainMediaListView
        Inherits MediaListView
        Implements IMainMediaFilePanel

        Private ReadOnly mediaGrid As MainMediaListViewGrid
        Private headerMenu As MainPanelHeaderMenu
        Private toggleHeaderMenuItem As TogglePanelHeaderMenuItem
        Private toggleHeaderSeparator As ToolStripSeparator
        Private pictureSizeMenuItem As CustomToolStripMenuItem
        Private pictureNoneMenuItem As CustomToolStripMenuItem
        Private pictureSmallMenuItem As CustomToolStripMenuItem
        Private pictureMediumMenuItem As CustomToolStripMenuItem
        Private sortByMenuItem As SortByContextMenuItem
        Private groupByMenuItem As CustomToolStripMenuItem
        Private disableGroupByMenuItem As CustomToolStripMenuItem
        Private disableGroupBySeparator As ToolStripSeparator
        Private setGroupByMenuItem As CustomToolStripMenuItem
        Private groupBySeparator As ToolStripSeparator
        Private groupByMenuLabel As ToolStripLabel
        Private collapseAlbumsMenuItem As CustomToolStripMenuItem

        ''' <summary>
        ''' The fields or sort of this view changed: the other tabs showing the same view take
        ''' them over.
        ''' </summary>
        Private Sub OnPanelFieldsConfigurationChanged(fields As Field(), sortOverride As DefinedSortOrder, sortColumns As ColumnSortOrder())
            For Each tab As MainContentTab In tabs
                Dim view = TryCast(tab.MainPanel, MainMediaListView)
                If view Is Nothing OrElse view Is Me OrElse Not tab.ContentView.Equals(Settings.ContentView) Then Continue For
                view.Settings.Fields = fields
                view.Settings.SortOverride = sortOverride
                view.Settings.SortColumns = sortColumns
                view.UpdateConfiguration(True)
            Next
        End Sub

        Private Sub IMainMediaFilePanel_GotoTop() Implements IMainMediaFilePanel.GotoTop
            GotoTop()
        End Sub

        Private Sub IMainMediaFilePanel_GotoPlayingTrack() Implements IMainMediaFilePanel.GotoPlayingTrack
            GotoPlayingTrack()
        End Sub

        ''' <summary>A track list has no pictures panel.</summary>
        Private ReadOnly Property IMainMediaFilePanel_PicturesPanelFocused As Boolean Implements IMainMediaFilePanel.PicturesPanelFocused
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property IMainMediaFilePanel_SelectedFiles As ItemList(Of MediaFile) Implements IMainMediaFilePanel.SelectedFiles
            Get
                Return GetSelectedFiles()
            End Get
        End Property

        ''' <summary>The artist of the first selected track, or Nothing without a selection.</summary>
        Private ReadOnly Property IMainMediaFilePanel_SelectedArtist As String Implements IMainMediaFilePanel.SelectedArtist
            Get
                Dim files As ItemList(Of MediaFile) = GetSelectedFiles()
                Return If(files.Count = 0, Nothing, files(0)(TagCode.Artist))
            End Get
        End Property

        Partial Private NotInheritable Class MainMediaListViewGrid
            Inherits MediaListView.MediaListViewGrid

            Partial Private NotInheritable Class MainMediaContextMenu
                Inherits MediaListView.MediaListViewGrid.MediaContextMenu
                Private searchInternetMenuItem As Controls.SearchInternetMenuItem
            End Class
        End Class
    End Class

End Class
