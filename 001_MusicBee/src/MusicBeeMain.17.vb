Imports MusicBee.Controls
Imports MusicBee.Media

Partial Friend NotInheritable Class MusicBeeMain
    Inherits MusicBee.Controls.Form
    Implements MusicBeeParentWindow, IHeaderPanel, IMessageFilter

    ''' <summary>
    ''' The Sort By menu of the main panel views. Its entries sit at fixed positions that the
    ''' views address by index: 0 playlist order (Rank), 1 the column sort (None), 2 a separator,
    ''' then the predefined orders, 10 Random, the defined sorting sets 1 to 8 (listed while they
    ''' hold fields), a separator and Descending. Each entry's Tag is its DefinedSortOrder and it
    ''' calls clickHandler.
    ''' </summary>
    Friend NotInheritable Class SortByContextMenuItem
        Inherits CustomToolStripMenuItem

        Private Shared ReadOnly predefinedOrders As DefinedSortOrder() = {DefinedSortOrder.ArtistAlbum, DefinedSortOrder.ArtistYearAlbum, DefinedSortOrder.Album, DefinedSortOrder.YearArtistAlbum, DefinedSortOrder.YearAlbum, DefinedSortOrder.GenreArtistAlbum, DefinedSortOrder.Title}
        Private Shared ReadOnly definedSortings As DefinedSortOrder() = {DefinedSortOrder.Custom1, DefinedSortOrder.Custom2, DefinedSortOrder.Custom3, DefinedSortOrder.Custom4, DefinedSortOrder.Custom5, DefinedSortOrder.Custom6, DefinedSortOrder.Custom7, DefinedSortOrder.Custom8}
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
            For Each order As DefinedSortOrder In definedSortings
                DropDownItems.Add(New CustomToolStripMenuItem(String.Empty, clickHandler, order))
            Next
            DropDownItems.Add(New ToolStripSeparator)
            descendingMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.Descend", "Descending"), clickHandler, DefinedSortOrder.Descending)
            DropDownItems.Add(descendingMenuItem)
            AddHandler DropDownOpening, AddressOf ShowDefinedSortings
            AddHandler DropDownOpening, openingHandler
        End Sub

        ''' <summary>Lists each defined sorting set that holds fields, by its fields.</summary>
        Private Sub ShowDefinedSortings(sender As Object, e As EventArgs)
            For index As Integer = 0 To definedSortings.Length - 1
                Dim hasFields As Boolean = DefinedSorting.CustomSortSet(index).Length > 0
                DropDownItems(11 + index).Visible = hasFields
                If hasFields Then DropDownItems(11 + index).Text = DefinedSorting.ToString(index)
            Next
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

    ''' <summary>The main panel view of radio stations: the track list with the radio's columns.</summary>
    Private NotInheritable Class RadioPanel
        Inherits MainMediaListView
    End Class

    ''' <summary>
    ''' The A to Z bar beside the main panel: a click on a letter (or, while the main panel is
    ''' sorted by year, on a year) goes to the first displayed file whose sort value starts with
    ''' it.
    ''' </summary>
    Private NotInheritable Class AzJumpBarPanel
        Inherits Control

        Private values As String() = GetLetters()
        Private yearField As TagCode = TagCode.None

        Public Sub New()
            SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
            Font = Fonts.Small
            Width = Display.DpiScaledPx(18)
        End Sub

        Private Shared Function GetLetters() As String()
            Dim letters As New List(Of String) From {"#"}
            For c As Integer = AscW("A"c) To AscW("Z"c)
                letters.Add(ChrW(c))
            Next
            Return letters.ToArray()
        End Function

        ''' <summary>
        ''' With enabled, the bar lists the decades of field in files instead of the letters.
        ''' </summary>
        Public Sub SetYearValues(enabled As Boolean, field As TagCode, files As MediaFile())
            If Not enabled OrElse files Is Nothing Then
                yearField = TagCode.None
                values = GetLetters()
            Else
                yearField = field
                Dim decades As New SortedSet(Of String)
                For Each file As MediaFile In files
                    Dim year As String = file(field)
                    If year.Length >= 4 Then decades.Add(year.Substring(0, 3) & "0")
                Next
                values = decades.ToArray()
            End If
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            e.Graphics.Clear(CurrentTheme.Colors.Panel.Body.Default.BackColor)
            If values.Length = 0 Then Return
            Dim itemHeight As Single = CSng(ClientSize.Height) / values.Length
            For i As Integer = 0 To values.Length - 1
                TextRenderer.DrawText(e.Graphics, values(i), Font, New Rectangle(0, CInt(i * itemHeight), ClientSize.Width, CInt(itemHeight)), CurrentTheme.Colors.Panel.Body.Default.ForeColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix)
            Next
        End Sub

        Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            If values.Length = 0 OrElse currentTab Is Nothing Then Return
            Dim index As Integer = Math.Min(values.Length - 1, Math.Max(0, e.Y * values.Length \ Math.Max(1, ClientSize.Height)))
            Dim value As String = values(index)
            Dim field As TagCode = If(yearField <> TagCode.None, yearField, TagCode.SortArtist)
            Dim panel = TryCast(currentTab.MainPanel, IMainMediaFilePanel)
            Dim grid = TryCast(currentTab.MainPanel, IMediaFileGrid)
            If panel Is Nothing OrElse grid Is Nothing Then Return
            For Each file As MediaFile In grid.GetDisplayedFiles()
                Dim text As String = file(field)
                Dim matches As Boolean
                If value = "#" Then
                    matches = text.Length > 0 AndAlso Not Char.IsLetter(text(0))
                Else
                    matches = text.StartsWith(value, StringComparison.OrdinalIgnoreCase)
                End If
                If matches Then
                    panel.GotoFile(file)
                    Return
                End If
            Next
        End Sub
    End Class

    ''' <summary>The window's A to Z bar, shown beside the main panel's view while ShowAzBar is on.</summary>
    Private Shared AzJumpBar As New AzJumpBarPanel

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

        ''' <summary>A filter was picked: the list starts again at its top.</summary>
        Public Sub OnFilterClicked() Implements IMainMediaFilePanel.OnFilterClicked
            MyBase.Reset(True)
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

        End Class
    End Class

End Class
