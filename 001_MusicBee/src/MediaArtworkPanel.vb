' Turns a filtered list of source files into a grid of artwork thumbnails, with optional group
' headers and an optional track list to the right or below. BuildPanel groups the included files
' by album, by file, or by a tag such as artist. It fills headerFiles, headerInfo and
' headerRowPadding, and ShowPanel then passes the saved state to picturesPanel and reloads the
' track list. RebuildContentGrouping repeats the Clear, BuildPanel and ShowPanel sequence when the
' grid width or thumbnail scale changes, because header placement depends on ColumnsPerRow.
' PreFilterMessage and splitterCompletionHandler let the user drag the border between thumbnails
' and track list, storing the new size in settings and refitting.
Imports MusicBee.Controls
Imports MusicBee.Media

Partial Friend NotInheritable Class MusicBeeMain

    Private Partial Class MediaArtworkPanel : Inherits Win32Control : Implements IMainMediaFilePanel, IMediaFileGrid, ISelectablePanel, IMessageFilter

#Region " IMainMediaFilePanel "

        ''' <summary>
        ''' Rebuilds headerFiles (one GroupedFile per thumbnail, holding its group's first source
        ''' index and track count), headerInfo (one caption and start index per header) and
        ''' headerRowPadding (one entry per row start). included is a mask over source indexes, and
        ''' Nothing includes every file. backingFilesReady stays False until ShowPanel runs.
        ''' </summary>
        Public Sub BuildPanel(ByVal included As BitArray, ByVal includedCount As Integer) Implements IMainMediaFilePanel.BuildPanel
            backingFilesReady = False
            buildPanelVersion += 1

            ' The mask is kept so RebuildContentGrouping can pass it back into BuildPanel when the
            ' layout changes.
            Me.included = included

            ' Perform any pre-processing on backing file list (eg sort content) so that we can generate our
            ' header data.
            Dim trackCount As Integer = 0
            Dim groupedFile As GroupedFile = Nothing
            ' The three lists are only appended to below, so they must start empty on each build.
            headerFiles.Clear()
            headerInfo.Clear()
            headerRowPadding.Clear()
            Dim groupCount As Integer = 0
            Dim albumFile As MediaFile = Nothing
            Dim albumIndex As Integer = 0
            Dim specificHeight As Integer = 0
            Dim itemHeight As Integer = picturesPanel.RowHeight

            ' A header row takes the bold font's height plus 18 DPI-scaled pixels when grouping
            ' albums by artist, or 14 otherwise.
            headerRowPaddingHeight = Display.GetFontHeight(Fonts.Big5Bold) + Display.DpiScaledPx(If(albumContentGroupByArtist, 18, 14))

            Dim columnsPerRow As Integer = picturesPanel.ColumnsPerRow
            Dim headerCaption As String
            ' This captures headerCaption, albumFile and albumIndex by reference, so
            ' headerCaption must be set before each call. It must also run before the group's
            ' first GroupedFile is added, because headerFiles.Count at that moment is the header's
            ' start index and decides whether the group begins a row.
            Dim headerAction As New MethodInvoker(
                Sub()
                    'Add header (but only if all files have not been filtered out in the group)
                    headerInfo.Add(New GroupHeaderInfo(headerCaption, headerFiles.Count))
                    albumFile = Nothing
                    albumIndex = 0
                    If headerFiles.Count Mod columnsPerRow = 0 Then
                        ' Because of header padding, if we are at the start of a row then the header needs to appear at the
                        ' bottom of the previous row. The previous iteration assigned us the padding height for the row
                        ' preceding the row that we have now started. (This has not yet been added to specificHeight).
                        headerRowPadding.Add(headerRowPaddingHeight)
                    End If
                End Sub)
            ' Headers appear only when content grouping is on and the view is not sorted by
            ' playlist order.
            Dim hasHeaders As Boolean = EffectiveContentGroupingEnabled

            Select Case pictureGroupBy
                Case PictureFileGrouping.Album
                    ' Starting at Long.MaxValue makes the first included file open a new group,
                    ' unless its album id is exactly that value.
                    Dim lastFileId As Long = Long.MaxValue
                    ' First-letter headers are never used when grouping by year or decade.
                    contentGroupByFirstLetter = hasHeaders AndAlso _
                        Settings.Layout.AlbumGroupByFirstCharacter AndAlso _
                        contentGroupBy <> TagCode.YearOnly AndAlso _
                        Not (contentGroupBy = TagCode.Decade)

                    Dim fileId As Long
                    Dim file As MediaFile
                    For sourceIndex As Integer = 0 To sourceFiles.Length - 1
                        If included Is Nothing OrElse included(sourceIndex) Then
                            file = sourceFiles(sourceIndex)
                            fileId = file.AlbumUniqueId
                            ' Only consecutive files with the same AlbumUniqueId merge into one
                            ' thumbnail. An album whose tracks are split into separate runs in
                            ' sourceFiles produces one thumbnail per run.
                            If fileId = lastFileId Then
                                ' trackCount counts the tracks after the first one. For example,
                                ' three adjacent tracks of one album leave it at 2, and the
                                ' group's Count becomes 3.
                                trackCount += 1
                            Else
                                If hasHeaders Then
                                    If (contentGroupByFirstLetter = False) Then
                                        headerCaption = file(contentGroupBy)
                                    Else
                                        ' ComparableValue can give Nothing, and in that case the
                                        ' raw tag value is used as the caption.
                                        headerCaption = file.ComparableValue(contentGroupBy)
                                        If headerCaption Is Nothing Then
                                            headerCaption = file(contentGroupBy)
                                        End If
                                    End If
                                    ' In album grouping, each new album run calls headerAction, so
                                    ' each run gets its own headerInfo entry.
                                    headerAction()
                                End If
                                If headerFiles.Count Mod columnsPerRow = 0 Then
                                    ' In this file grouping by album it is difficult to impose a sort order grouping by unique
                                    ' album subsequences because you would want to impose this sort on a track data grouping.
                                    ' To solve the problem, the space between rows of thumbnails is dynamically increased so
                                    ' that you can see at a glance where the album boundaries are.
                                    specificHeight += itemHeight
                                    headerRowPadding.Add(albumIndex)
                                End If
                                ' The previous group's count is closed here, before the new group
                                ' replaces it.
                                If (groupedFile IsNot Nothing) Then groupedFile.Count = trackCount + 1
                                groupedFile = New GroupedFile(file, sourceIndex)
                                headerFiles.Add(groupedFile)
                                groupCount += 1
                                trackCount = 0
                                lastFileId = fileId
                            End If
                        End If
                    Next

                    ' The last group has no later group to close it, so its count is set after the
                    ' loop.
                    If (groupedFile IsNot Nothing) Then
                        groupedFile.Count = trackCount + 1
                    End If

                ' One thumbnail per included file. headerAction is not called here, so headerInfo
                ' stays empty even when hasHeaders is True. groupCount stays 0, so no padding is
                ' added at the end.
                Case PictureFileGrouping.File
                    For sourceIndex As Integer = 0 To sourceFiles.Length - 1
                        ' Every included source file gets its own thumbnail with a count of 1. A
                        ' Nothing mask means every file is included.
                        If included Is Nothing OrElse included(sourceIndex) Then headerFiles.Add(New GroupedFile(sourceFiles(sourceIndex), sourceIndex, 1))
                    Next
                    contentGroupByFirstLetter = False

                ' Tag-based grouping (artist, composer and similar) reads originalSourceFiles
                ' rather than sourceFiles, and at the end replaces sourceFiles with the regrouped
                ' order.
                Case Else
                    contentGroupByFirstLetter = hasHeaders

                    Dim groupByTag As TagCode = GetGroupByTagCode(False)
                    ' GetTagValues is passed True for this flag only when grouping by Artist.
                    Dim copyArtistTagToAlbumArtist As Boolean = (pictureGroupBy = PictureFileGrouping.Artist)
                    Dim groupingArtist As String = Nothing
                    ' groupingArtist is Nothing here, so groupingArtistEmpty is True and the
                    ' filter below lets every tag value through.
                    Dim groupingArtistEmpty As Boolean = String.IsNullOrEmpty(groupingArtist)
                    Dim unknownText As String = StringHelper.GetUnknownText(groupByTag)
                    Dim groupedFiles As New List(Of GroupedFile)
                    For sourceIndex As Integer = 0 To originalSourceFiles.Length - 1
                        If included Is Nothing OrElse included(sourceIndex) Then
                            Dim file As MediaFile = originalSourceFiles(sourceIndex)
                            Dim tagValues As String() = file.GetTagValues(groupByTag, copyArtistTagToAlbumArtist)
                            ' Files with no value for the tag are all added under the unknown text
                            ' with an empty second name.
                            If tagValues.Length = 0 Then
                                groupedFiles.Add(New GroupedFile(file, sourceIndex, unknownText, ""))
                            Else
                                For tagValueIndex As Integer = 0 To tagValues.Length - 1
                                    If groupingArtistEmpty OrElse String.Compare(tagValues(tagValueIndex), groupingArtist, StringComparison.OrdinalIgnoreCase) = 0 Then
                                        ' Repeated values within one file, compared ignoring case,
                                        ' are skipped. For example, values "A", "a", "B" give two
                                        ' entries, so a file appears once per distinct value.
                                        For previousTagValueIndex As Integer = 0 To tagValueIndex - 1
                                            If String.Compare(tagValues(previousTagValueIndex), tagValues(tagValueIndex), StringComparison.OrdinalIgnoreCase) = 0 Then GoTo NextTagValue
                                        Next
                                        ' SourceIndex is left at -1 for now. Items that start a
                                        ' group get their real index after sorting.
                                        groupedFiles.Add(New GroupedFile(file, -1, tagValues(tagValueIndex), MediaFileComparer.GetComparableArtistName(tagValues(tagValueIndex))))
                                    End If
NextTagValue:
                                Next
                            End If
                        End If
                    Next
                    ' The sort puts entries with equal names next to each other, and the loop
                    ' below relies on that to form groups.
                    Parallel.Sort(groupedFiles, New GroupedFileComparer(groupedFiles))

                    albumCount.Clear()
                    Dim lastGroupedFile As GroupedFile = Nothing
                    Dim lastCaption As String = Nothing
                    Dim lastFileId As Long = Long.MaxValue
                    Dim newSourceFiles As New List(Of MediaFile)(groupedFiles.Count)
                    For fileIndex As Integer = 0 To groupedFiles.Count - 1
                        Dim groupedItem As GroupedFile = groupedFiles(fileIndex)
                        Dim file As MediaFile = groupedItem.File
                        ' A new group starts whenever ComparableName differs from the previous
                        ' group's name, compared ignoring case under the current culture.
                        If String.Compare(groupedItem.ComparableName, lastCaption, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                            trackCount += 1
                        Else
                            If hasHeaders Then
                                headerCaption = groupedItem.ComparableName
                                ' A group whose name equals the unknown text gets an empty header
                                ' caption.
                                If headerCaption = unknownText Then headerCaption = String.Empty
                                headerAction()
                            End If
                            If (lastGroupedFile IsNot Nothing) Then
                                lastGroupedFile.Count = trackCount + 1
                            End If
                            lastGroupedFile = groupedItem
                            ' Each item is added to newSourceFiles in this same order, and that
                            ' list becomes sourceFiles. So fileIndex is the item's index into the
                            ' new sourceFiles.
                            groupedItem.SourceIndex = fileIndex
                            trackCount = 0
                            If headerFiles.Count Mod columnsPerRow = 0 Then
                                specificHeight += itemHeight
                                headerRowPadding.Add(albumIndex)
                            End If
                            headerFiles.Add(groupedItem)
                            groupCount += 1
                            lastCaption = groupedItem.ComparableName
                        End If
                        ' albumCount counts albums per GroupId, adding one each time the album id
                        ' or the name changes from the previous item. For example, a group sorted
                        ' as albums X, X, Y counts 2. Non-adjacent tracks of one album would be
                        ' counted twice.
                        Dim albumId As Long = file.AlbumUniqueId
                        If albumId <> lastFileId OrElse _
                           String.Compare(groupedItem.ComparableName, lastCaption, StringComparison.OrdinalIgnoreCase) <> 0 Then
                            lastFileId = albumId
                            lastCaption = groupedItem.ComparableName
                            Dim count As Integer
                            If (albumCount.TryGetValue(groupedItem.GroupId, count) = False) Then
                                albumCount.Add(groupedItem.GroupId, 1)
                            Else
                                albumCount(groupedItem.GroupId) = count + 1
                            End If
                        End If
                        ' A file listed under two distinct tag values is added twice, so the new
                        ' sourceFiles can be longer than the included set.
                        newSourceFiles.Add(file)
                    Next
                    If (lastGroupedFile IsNot Nothing) Then
                        lastGroupedFile.Count = trackCount + 1
                    End If
                    sourceFiles = newSourceFiles.ToArray()
            End Select

            If hasHeaders Then
                If albumFile IsNot Nothing Then headerInfo(headerInfo.Count - 1).EndIndex = headerFiles.Count - 1

                ' Blank GroupedFile entries fill out the last row of groups. For example,
                ' groupCount 7 with 3 columns gives remainder 1, and the loop adds 2 blanks,
                ' making 9.
                If groupCount Mod columnsPerRow <> 0 Then
                    ' Pad out any unfilled rows of content so that the content starts on a new row
                    Dim remainder = ((groupCount - 1) Mod columnsPerRow) + 1
                    For i As Integer = remainder To columnsPerRow - 1
                        headerFiles.Add(New GroupedFile(Nothing, -1))
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Marks the backing files ready and restores the thumbnail grid from state. The track list
        ''' is then reloaded, using state.SubPanel for its own position.
        ''' </summary>
        Public Sub ShowPanel(ByVal state As PanelState, Optional ByVal asyncArtworkRetrieval As Boolean = True) Implements IMainMediaFilePanel.ShowPanel
            backingFilesReady = True

            picturesPanel.ShowPanel(state)
            If (tracksPanel IsNot Nothing) Then PopulateSelectedTracksList(state)
        End Sub

        ''' <summary>
        ''' The grid's state is returned, with the track list's state attached as SubPanel when the
        ''' list exists.
        ''' </summary>
        Public Function GetState(Optional ByVal fixTopIndex As Boolean = False) As PanelState Implements IMainMediaFilePanel.GetState
            GetState = picturesPanel.GetState()
            If (tracksPanel IsNot Nothing) Then GetState.SubPanel = tracksPanel.GetState(False)
        End Function

        Public Sub GotoTop() Implements IMainMediaFilePanel.GotoTop
            picturesPanel.VerticalScrollPosition = 0
        End Sub

        ''' <summary>
        ''' The track list is searched first. Only if it cannot show the file does the thumbnail
        ''' grid try.
        ''' </summary>
        Public Function GotoFile(ByVal [file] As MediaFile) As Boolean Implements IMainMediaFilePanel.GotoFile
            If tracksPanel IsNot Nothing AndAlso tracksPanel.GotoFile([file]) Then Return True
            Return picturesPanel.GotoFile([file])
        End Function

        ''' <summary>
        ''' Does nothing when no media is playing. Otherwise it tries the track list and then
        ''' scrolls the grid to the playing item.
        ''' </summary>
        Public Sub GotoPlayingTrack() Implements IMainMediaFilePanel.GotoPlayingTrack
            Dim selection As MediaFile = Player.CurrentMedia
            If selection Is Nothing Then Return
            If tracksPanel IsNot Nothing AndAlso tracksPanel.GotoFile(selection) Then Return
            picturesPanel.GotoItem(selection, False, True, True)
        End Sub

        Public Overridable Function Find(ByVal text As String, Optional ByVal startFromSelected As Boolean = False, Optional ByVal searchType As DataType = DataType.String) As Boolean Implements IMediaFileGrid.Find
            Return picturesPanel.Find(text, startFromSelected, searchType)
        End Function

        Private Sub ActivatePanel() Implements ISelectablePanel.ActivatePanel
        End Sub

        ''' <summary>
        ''' Returns the thumbnail grid, plus the first panel the track list reports when a track
        ''' list is shown.
        ''' </summary>
        Private Function GetPanels() As ISelectablePanel() Implements ISelectablePanel.GetPanels
            If tracksPanel Is Nothing Then Return New ISelectablePanel() {picturesPanel}
            Return New ISelectablePanel() {picturesPanel, DirectCast(tracksPanel, ISelectablePanel).GetPanels()(0)}
        End Function

        ''' <summary>
        ''' Select-all goes to the track list only when it has focus. Only the grid path raises
        ''' OnSelectedFilesChanged here.
        ''' </summary>
        Public Sub SelectAll(Optional ByVal [set] As Boolean = True) Implements IMediaFileGrid.SelectAll
            If tracksPanel Is Nothing OrElse Not tracksPanel.Focused Then
                picturesPanel.SelectAll([set])
                MusicBeeMain.OnSelectedFilesChanged(Me)
            Else
                tracksPanel.SelectAll([set])
            End If
        End Sub

        Public Sub EnsureSelectedItemVisible() Implements IMediaFileGrid.EnsureSelectedItemVisible
            If picturesPanel.SelectedIndices.Count > 0 Then
                picturesPanel.EnsureVisible(picturesPanel.SelectedIndices(0), AnchorStyles.None, 0)
            End If
        End Sub

        ''' <summary>
        ''' Both panels are refreshed with the updated files so they stay consistent.
        ''' </summary>
        Public Sub RefreshFiles(ByVal files As System.Collections.Generic.IList(Of MediaFile), ByVal updatedField As TagCode) Implements IMediaFileGrid.RefreshFiles
            If tracksPanel IsNot Nothing Then tracksPanel.RefreshFiles(files, updatedField)
            picturesPanel.RefreshFiles(files, updatedField)
        End Sub

#End Region

#Region " Private methods "

        ''' <summary>
        ''' Sorting by playlist order turns off headers even when content grouping is enabled.
        ''' </summary>
        Private ReadOnly Property EffectiveContentGroupingEnabled() As Boolean
            Get
                Return Not sortByPlaylistOrder AndAlso contentGroupingEnabled
            End Get
        End Property

        ''' <summary>
        ''' The getter gives Title for file grouping and ArtistAlbum for tag groupings. For album
        ''' grouping, it gives the video order for video content, the playlist's override for
        ''' custom-sorted playlists (or the layout order if the override is None), and otherwise the
        ''' layout order.
        ''' </summary>
        Private Property SortingOrder() As DefinedSortOrder
            Get
                Select Case pictureGroupBy
                    Case PictureFileGrouping.File
                        Return DefinedSortOrder.Title

                    Case PictureFileGrouping.Album
                        If Settings.ContentLocation.Type = ContentType.Video Then
                            Return Settings.Layout.VideoSortOrder
                        ElseIf Settings.ContentLocation.Type = ContentType.Playlist AndAlso DirectCast(Settings.ContentSourceFolder, PlaylistInfo).AllowCustomSorting Then
                            Dim sortOverride As DefinedSortOrder = DirectCast(Settings.ContentSourceFolder, PlaylistInfo).SortOverride
                            Return If(sortOverride <> DefinedSortOrder.None, sortOverride, Settings.Layout.SortOrder)
                        Else
                            Return Settings.Layout.SortOrder
                        End If

                    Case Else
                        Return DefinedSortOrder.ArtistAlbum
                End Select
            End Get
            Set(ByVal value As DefinedSortOrder)
                ' The setter always writes the video order for video content. For other content it
                ' ignores non-album groupings, writes the layout order when the source is not a
                ' custom-sorted playlist, and otherwise stores the order on the playlist, clears
                ' its sorting fields and saves it.
                If Settings.ContentLocation.Type = ContentType.Video Then
                    Settings.Layout.VideoSortOrder = value
                    Exit Property
                ElseIf pictureGroupBy <> PictureFileGrouping.Album Then
                    Exit Property
                ElseIf Settings.ContentLocation.Type <> ContentType.Playlist OrElse Not DirectCast(Settings.ContentSourceFolder, PlaylistInfo).AllowCustomSorting Then
                    Settings.Layout.SortOrder = value
                ElseIf TypeOf Settings.ContentSourceFolder Is SmartPlaylist Then
                    Dim playlist As SmartPlaylist = DirectCast(Settings.ContentSourceFolder, SmartPlaylist)
                    ' When a smart playlist's limit is chosen by sort order, None is stored
                    ' instead of the new value.
                    playlist.SortOverride = If(playlist.Query.LimitEnabled AndAlso playlist.Query.LimitSelectedBy = QueryLimitBy.SortOrder, DefinedSortOrder.None, value)
                    playlist.SortingFields = New FieldSortOrder() {}
                    playlist.Save()
                Else
                    Dim playlist As PlaylistInfo = DirectCast(Settings.ContentSourceFolder, PlaylistInfo)
                    playlist.SortOverride = value
                    playlist.SortingFields = New FieldSortOrder() {}
                    playlist.Save()
                End If

                ' The changed order is also saved into the active custom view, if there is one.
                If (Settings.ContentView.CustomViewName IsNot Nothing) Then SaveCustomSettings()
            End Set
        End Property

        ''' <summary>
        ''' An application-wide message filter that turns the border next to the track list into a
        ''' drag splitter. It acts only when the track list is at Right or a later location, and
        ''' only on mouse moves and button-downs in this control's child windows while no splitter
        ''' drag is active.
        ''' </summary>
        Private Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            Dim splitterOffset As Integer
            If showTracksLocation >= AlbumTracksDisplayLocation.Right Then
                ' WM_MOUSEMOVE or WM_LBUTTONDOWN
                If m.Msg = Win32.WM_MOUSEMOVE OrElse m.Msg = &H201 Then
                    If Win32.IsChildWindow(Handle, m.HWnd) AndAlso Not MusicBee.Controls.Splitter.Active Then
                        Dim screenPoint As Point = Control.MousePosition
                        Dim clientPoint As Point = PointToClient(screenPoint)
                        Dim splitterBounds As Rectangle
                        If showTracksLocation = AlbumTracksDisplayLocation.Right Then
                            ' The hit zone spans DpiScaledPx(2) pixels on each side of the track
                            ' list's edge plus one. For example, it is 5 pixels wide when that
                            ' call returns 2.
                            splitterBounds = New Rectangle(tracksPanel.Left - Display.DpiScaledPx(2), 0, Display.DpiScaledPx(2) * 2 + 1, Height)
                        Else
                            splitterBounds = New Rectangle(0, tracksPanel.Top - Display.DpiScaledPx(2), Width, Display.DpiScaledPx(2) * 2 + 1)
                        End If
                        If splitterBounds.Contains(clientPoint) Then
                            ' The bounds are converted to screen coordinates before being passed
                            ' to Splitter.ShowCursor.
                            splitterBounds.Location = PointToScreen(splitterBounds.Location)
                            If showTracksLocation = AlbumTracksDisplayLocation.Right Then
                                ' The cursor is only assigned when it changes, to avoid setting it
                                ' on every mouse move.
                                If picturesPanel.Cursor IsNot Cursors.SizeWE Then
                                    picturesPanel.Cursor = Cursors.SizeWE
                                    tracksPanel.Cursor = Cursors.SizeWE
                                End If
                                If m.Msg = &H201 Then
                                    ' The bar is narrowed by one scaled pixel on each side, and
                                    ' splitterOffset records how far the mouse is from the bar's
                                    ' left edge.
                                    splitterBounds.Inflate(-Display.DpiScaledPx(1), 0)
                                    splitterOffset = Control.MousePosition.X - splitterBounds.X
                                    ' The mouse is clipped horizontally, from the grid's left edge
                                    ' plus the offset across the rest of the control. The vertical
                                    ' range of -32767 with a height of 65536 leaves vertical
                                    ' movement effectively unrestricted.
                                    System.Windows.Forms.Cursor.Clip = New Rectangle(picturesPanel.PointToScreen(New Point(0, 0)).X + splitterOffset, -32767, Width - picturesPanel.Left + 1, 65536)
                                End If
                            Else
                                If picturesPanel.Cursor IsNot Cursors.SizeNS Then
                                    picturesPanel.Cursor = Cursors.SizeNS
                                    tracksPanel.Cursor = Cursors.SizeNS
                                End If
                                If m.Msg = &H201 Then
                                    splitterBounds.Inflate(0, -Display.DpiScaledPx(1))
                                    splitterOffset = Control.MousePosition.Y - splitterBounds.Y
                                    ' This is the vertical counterpart: clipped from the grid's
                                    ' top plus the offset downward, with the horizontal range left
                                    ' open.
                                    System.Windows.Forms.Cursor.Clip = New Rectangle(-32767, picturesPanel.PointToScreen(New Point(0, 0)).Y + splitterOffset, 65536, Height - picturesPanel.Top + 1)
                                End If
                            End If
                            If m.Msg = &H201 Then
                                MusicBee.Controls.Splitter.ShowCursor(MusicBeeApplication.MainWindow, splitterBounds, splitterOffset, 1, MusicBee.Settings.CurrentTheme.Colors.Panel.Body.Default.BorderColor, New MusicBee.Controls.SplitterCompletionHandler(AddressOf splitterCompletionHandler), Nothing)
                                ' Returning True consumes the button-down so the child control
                                ' does not also receive it while the splitter drag runs.
                                Return True
                            End If
                            ' Mouse moves over the bar only change the cursor and are still
                            ' delivered.
                            Return False
                        End If
                        ' Outside the bar, the default cursor is restored and the clip is
                        ' released. A wait cursor is left in place.
                        If picturesPanel.Cursor IsNot Cursors.Default AndAlso picturesPanel.Cursor IsNot Cursors.WaitCursor Then
                            picturesPanel.Cursor = Cursors.Default
                            tracksPanel.Cursor = Cursors.Default
                            System.Windows.Forms.Cursor.Clip = Rectangle.Empty
                        End If
                    End If
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Runs when a splitter drag ends. It always restores cursors and releases the clip. Only a
        ''' non-zero delta changes the stored size: for example, a width of 300 with delta 40
        ''' becomes 260. The layout is then refitted and repainted.
        ''' </summary>
        Private Sub splitterCompletionHandler(ByVal delta As Integer, ByVal context As Object)
            picturesPanel.Cursor = Cursors.Default
            tracksPanel.Cursor = Cursors.Default
            System.Windows.Forms.Cursor.Clip = Rectangle.Empty
            If delta <> 0 Then
                If showTracksLocation = AlbumTracksDisplayLocation.Right Then
                    MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelWidth -= delta
                Else
                    MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelHeight -= delta
                End If
                RefitControls()
                picturesPanel.RefitControls(False)
                picturesPanel.Invalidate()
            End If
        End Sub

        ''' <summary>
        ''' Size changes before initialisation are ignored.
        ''' </summary>
        Protected Overrides Sub OnLayoutSizeChanged()
            If isInitialised Then
                RefitControls()
            End If
        End Sub

        ''' <summary>
        ''' Gives the track list its stored width or height and the thumbnail grid the rest. A
        ''' missing or non-positive size is first replaced by a default: 200 font-scaled pixels
        ''' wide, or a column header plus five rows of text high.
        ''' </summary>
        Private Sub RefitControls()
            Dim picturesBounds As New Rectangle(0, 0, Width, Height)
            If showTracksLocation >= AlbumTracksDisplayLocation.Right Then
                If showTracksLocation = AlbumTracksDisplayLocation.Right Then
                    If MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelWidth <= 0 Then
                        MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelWidth = Display.GetFontScaledWidth(200)
                    End If
                    picturesBounds.Width = picturesBounds.Width - MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelWidth
                Else
                    If MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelHeight <= 0 Then
                        MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelHeight = MusicBee.Controls.ListView.ColumnsHeaderHeight + (Display.DefaultFontHeight + Display.DpiScaledPx(4)) * 5
                    End If
                    picturesBounds.Height = picturesBounds.Height - MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelHeight
                End If
                If tracksPanel IsNot Nothing Then
                    If showTracksLocation = AlbumTracksDisplayLocation.Right Then
                        tracksPanel.Bounds = New Rectangle(Width - MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelWidth, 0, MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelWidth, Height)
                    Else
                        tracksPanel.Bounds = New Rectangle(0, picturesBounds.Bottom, Width, MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.PanelHeight)
                    End If
                End If
            End If
            ' Nothing is done when the grid's bounds are unchanged. Without headers, or when only
            ' the height changed, the bounds are simply applied. A width change with headers needs
            ' a full rebuild, because headers are aligned to row starts.
            If picturesBounds <> picturesPanel.Bounds Then
                If Not EffectiveContentGroupingEnabled OrElse headerFiles.Count = 0 OrElse picturesBounds.Width = picturesPanel.Width Then
                    picturesPanel.Bounds = picturesBounds
                    Return
                End If
                RebuildContentGrouping(False, picturesBounds)
            End If
        End Sub

        ''' <summary>
        ''' The grouping is rebuilt only when the grid reports a scale change and headers are
        ''' present.
        ''' </summary>
        Private Sub OnPictureScalerChanged()
            If picturesPanel.OnPictureScalerChanged() AndAlso EffectiveContentGroupingEnabled AndAlso headerFiles.Count > 0 Then
                RebuildContentGrouping(False)
            End If
        End Sub

        ''' <summary>
        ''' Saves the grid state with its top file, suspends painting, and rebuilds the grouping.
        ''' Painting resumes in Finally whether or not the rebuild throws, and any exception is
        ''' caught and ignored.
        ''' </summary>
        Private Sub RebuildContentGrouping(ByVal sortFiles As Boolean, Optional ByVal picturesPanelBounds As Rectangle = Nothing)
            Dim state As PanelState = picturesPanel.GetStateWithTopFile()
            Win32.SuspendPaint(picturesPanel)
            Try
                If Not picturesPanelBounds.IsEmpty Then
                    ' The new bounds are applied before BuildPanel so that the ColumnsPerRow it
                    ' reads matches the resized grid.
                    picturesPanel.Bounds = picturesPanelBounds
                End If
                Clear(False)
                If sortFiles Then
                    ' A re-sort changes the item order, so the saved position is dropped rather
                    ' than restored.
                    state = Nothing
                    ApplySorting()
                End If
                BuildPanel(included, -1)
                ShowPanel(state, True)
            Catch ex As Exception
            Finally
                Win32.ResumePaint(picturesPanel, True)
            End Try
        End Sub

        ''' <summary>
        ''' Loads the track list, which the callers only do when it exists. With no thumbnail
        ''' selected it shows every displayed file and drops the saved state. With a selection it
        ''' shows the selected thumbnails' files. In album grouping, switching between these two
        ''' modes also swaps the sort columns.
        ''' </summary>
        Private Sub PopulateSelectedTracksList(Optional ByVal state As PanelState = Nothing)
            Dim albumGrouping As Boolean = (pictureGroupBy = PictureFileGrouping.Album)
            Dim files As List(Of MediaFile)
            If picturesPanel.SelectedIndices.Count = 0 Then
                files = GetDisplayedFiles()
                state = Nothing
                If albumGrouping AndAlso tracksPanel.ShowSingleAlbum Then
                    tracksPanel.ShowSingleAlbum = False
                    If showTracksLocation = AlbumTracksDisplayLocation.Right Then
                        ' When leaving single-album mode, a side-bar list takes its sort settings
                        ' from the tracks-list configuration, and a bottom list takes them from
                        ' the content view configuration.
                        tracksPanel.Settings.SortColumns = MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarSortColumns
                        tracksPanel.Settings.SortOverride = MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarSortOverride
                        tracksPanel.UpdateConfiguration(False)
                        tracksPanel.Invalidate()
                    Else
                        Dim viewConfiguration As ContentViewConfiguration = MusicBee.Settings.LayoutConfiguration.ContentView(1, 0)
                        tracksPanel.Settings.SortColumns = viewConfiguration.SortColumns
                        tracksPanel.Settings.SortOverride = viewConfiguration.SortOverride
                        tracksPanel.UpdateConfiguration(False)
                        tracksPanel.Invalidate()
                    End If
                End If
            Else
                files = picturesPanel.SelectedPictureFiles
                If albumGrouping AndAlso Not tracksPanel.ShowSingleAlbum Then
                    tracksPanel.ShowSingleAlbum = True
                    tracksPanel.Settings.SortColumns = tracksPanel.AlbumSortColumns
                    tracksPanel.Settings.SortOverride = tracksPanel.AlbumSortOverride
                    tracksPanel.UpdateConfiguration(False)
                    tracksPanel.Invalidate()
                End If
            End If
            ' The sub-panel state, when present, restores the track list's position after loading.
            tracksPanel.LoadFiles(files, False, False, If(state Is Nothing, Nothing, state.SubPanel), Nothing)
        End Sub

        ''' <summary>
        ''' Selection changes are reported first, and the track list then follows the new selection.
        ''' </summary>
        Private Sub OnSelectedIndexChanged()
            MusicBeeMain.OnSelectedFilesChanged(Me)
            If tracksPanel IsNot Nothing Then
                PopulateSelectedTracksList()
            End If
        End Sub

        ''' <summary>
        ''' The people flag switches Artist and Composer to their people variants. Other groupings
        ''' use contentGroupBy when headers are on, otherwise the first field of the current sort
        ''' order, or Album when that order has no fields.
        ''' </summary>
        Private Function GetGroupByTagCode(ByVal people As Boolean) As TagCode
            Select Case pictureGroupBy
                Case PictureFileGrouping.Artist
                    Return If(people, TagCode.ArtistPeople, TagCode.Artist)
                Case PictureFileGrouping.SortArtist
                    Return TagCode.SortArtist
                Case PictureFileGrouping.AlbumArtist
                    Return TagCode.AlbumArtist
                Case PictureFileGrouping.SortAlbumArtist
                    Return TagCode.SortAlbumArtist
                Case PictureFileGrouping.Composer
                    Return If(people, TagCode.ComposerPeople, TagCode.Composer)
                Case PictureFileGrouping.SortComposer
                    Return TagCode.SortComposer
                Case Else
                    If EffectiveContentGroupingEnabled Then
                        Return contentGroupBy
                    Else
                        Dim sortingFields As List(Of FieldSortOrder) = DefinedSorting.GetSortingFields(SortingOrder, True)
                        If sortingFields.Count = 0 Then
                            Return TagCode.Album
                        Else
                            Return sortingFields(0).Field
                        End If
                    End If
            End Select
        End Function

#End Region

    End Class

End Class
