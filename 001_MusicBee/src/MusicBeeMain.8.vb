' Adds a picture-grid panel and two list-view subclasses to the main window. The picture panel
' keeps a locked cache of drawn pictures, which artist-picture updates and file refreshes empty
' before a repaint. It builds per-album context menus whose items carry their files, so the click
' handlers can pass them to PlayManager. It also finds and selects header entries by search text
' or by media file, and forwards to the expanded panel when that panel is active. The
' track-details grid saves its columns, grouping and sort to the artwork panel settings, and the
' main list-view grid reports a file summary and decides when a drag toward the left sidebar may
' show a popup.
Imports MusicBee.Controls
Imports MusicBee.Media

Partial Friend NotInheritable Class MusicBeeMain
    Inherits Controls.Form
    Implements MusicBeeParentWindow, IHeaderPanel, IMessageFilter

#Region "Classes - MediaArtworkPanel"
    Partial Private Class MediaArtworkPanel
        Inherits Win32Control
        Implements IMainMediaFilePanel, IMediaFileGrid, ISelectablePanel, IMessageFilter


#Region "Inherited Types"

        Partial Private Class PicturesDisplayPanel
            Inherits Controls.Panel
            Implements ISelectablePanel

            ''' <summary>
            ''' An index of -1 means every picture changed: the whole cache is dropped and the panel
            ''' is repainted directly. A single index drops only that entry and marshals the repaint
            ''' through MusicBeeApplication.Invoke.
            ''' </summary>
            Private Sub OnArtistPictureUpdated(pictureIndex As Integer)
                If pictureIndex = -1 Then
                    ClearPictureCache()
                    Invalidate(False)
                    Return
                End If

                ' The lock covers both the lookup and the removal, so a concurrent paint cannot
                ' pick up the entry while it is being released. Its image goes back to pictureList
                ' with Release only after it is out of the cache.
                SyncLock pictureCache
                    Dim pic As CachedPicture
                    If pictureCache.TryGetValue(pictureIndex, pic) Then
                        ' Redraw required - remove from cache immediately
                        pictureCache.Remove(pictureIndex)
                        pictureList.Release(pic.Image)
                    End If
                End SyncLock

                ' Decouple UI thread to avoid possible cross-thread deadlock
                MusicBeeApplication.Invoke(Sub() Invalidate(False))
            End Sub

            ''' <summary>
            ''' The three person-sort groupings get their group value turned back into display order
            ''' at the first ", ". Example: "Smith, John" finds ", " at 5 and returns "John Smith".
            ''' Values with no ", " are returned as is, and so are values with ", " at position 0,
            ''' because the test needs i &gt; 0.
            ''' </summary>
            Private Shared Function GetGroupId(ByVal pictureFiles As IList(Of GroupedFile), ByVal index As Integer, ByVal grouping As PictureFileGrouping) As String
                Select Case grouping
                    Case PictureFileGrouping.SortComposer, PictureFileGrouping.SortArtist, PictureFileGrouping.SortAlbumArtist
                        ' ComparableName only used to store 'Last, First Middle' for sort purposes - group by raw value
                        Dim groupId As String = pictureFiles(index).GroupId
                        Dim i As Integer = groupId.IndexOf(", ", StringComparison.Ordinal)
                        If i > 0 Then
                            groupId = groupId.Substring(i + 2).TrimStart() & " " & groupId.Substring(0, i)
                        End If

                        Return groupId
                    Case Else
                        Return pictureFiles(index).GroupId
                End Select
            End Function

            ''' <summary>
            ''' Delegates to the owning artwork panel, which picks the tag that header entries are
            ''' compared on; Find passes False.
            ''' </summary>
            Private Function GetGroupByTagCode(people As Boolean) As TagCode
                Return parent.GetGroupByTagCode(people)
            End Function
#Region "Album Context Menu"

            ''' <summary>
            ''' The menu items are rebuilt on every right-click from the files behind the clicked
            ''' picture. The strip itself is created once, owned by components, and reused. Layout
            ''' is suspended while the items are swapped so the menu lays itself out once before it
            ''' is shown.
            ''' </summary>
            Private Sub ShowAlbumContextMenu(pt As Point, pictureIndex As Integer)
                Dim files As List(Of MediaFile) = GetAlbumFiles(pictureIndex, True)
                If albumTracksContextMenu Is Nothing Then
                    albumTracksContextMenu = New CustomContextMenuStrip(components)
                End If

                albumTracksContextMenu.SuspendLayout()
                albumTracksContextMenu.Items.Clear()
                albumTracksContextMenu.Items.AddRange(GetAlbumContextMenu(headerFiles(pictureIndex).GroupId, False, files))
                albumTracksContextMenu.ResumeLayout()
                albumTracksContextMenu.Show(Me, pt)
            End Sub

            ''' <summary>
            ''' Per-track grouping and groups with at most one album get a flat menu from
            ''' GetAlbumContextMenuItems, and only the latter shows the album name. Otherwise each
            ''' album gets its own submenu, followed by an A-Z list of every track.
            ''' </summary>
            Private Function GetAlbumContextMenu(groupId As String, tracksOnly As Boolean, ByVal files As List(Of MediaFile)) As ToolStripItem()
                If pictureGroupBy = PictureFileGrouping.Track Then
                    Return GetAlbumContextMenuItems(files, False, tracksOnly)
                End If

                If GetAlbumCount(groupId) <= 1 Then
                    Return GetAlbumContextMenuItems(files, True, tracksOnly)
                End If


                ' Group tracks by album
                Dim contextMenu As New List(Of ToolStripItem)
                Dim albumFiles As List(Of MediaFile) = Nothing
                Dim groupMenu As CustomToolStripMenuItem = Nothing
                ' Long.MaxValue is a sentinel, so the first file always opens a group. A group
                ' closes whenever the album id differs from the previous file's, so an album whose
                ' tracks are not adjacent in files gets more than one submenu.
                Dim prevAlbumId As Long = Long.MaxValue

                For Each file As MediaFile In files
                    Dim albumId As Long = file.AlbumUniqueId
                    If albumId <> prevAlbumId Then
                        ' A group's items are built only when the next album starts, which is why
                        ' the last group is finished after the loop.
                        If groupMenu IsNot Nothing Then groupMenu.DropDownItems.AddRange(GetAlbumContextMenuItems(albumFiles, False, tracksOnly))
                        Dim album As String = file(TagCode.Album)
                        ' Names over 50 characters become the first 47 plus "...", exactly 50 in
                        ' all. "&" is doubled because a single ampersand marks a mnemonic in menu
                        ' text.
                        If album.Length = 0 Then
                            album = Localisation.GetTranslation("Main.msg.UnAl", "Unknown Album")
                        ElseIf album.Length > 50 Then
                            album = album.Substring(0, 47) & "..."
                        End If

                        groupMenu = New CustomToolStripMenuItem("  " & album.Replace("&", "&&"))
                        contextMenu.Add(groupMenu)
                        prevAlbumId = albumId
                        albumFiles = New List(Of MediaFile)
                    End If

                    albumFiles.Add(file)
                Next
                ' Closes the final album group, which the loop itself never finishes.
                groupMenu.DropDownItems.AddRange(GetAlbumContextMenuItems(albumFiles, False, tracksOnly))

                Dim playTrack As New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.AllTracks", "  A-Z List of Tracks"))
                ' Sorting by title reorders the caller's list in place. This happens after the
                ' album submenus have already built their items from separate per-album lists, so
                ' those submenus keep album order.
                files.Sort(New MediaFileComparer(TagCode.Title))
                playTrack.DropDown.SuspendLayout()
                For Each file As MediaFile In files
                    Dim title As String = file(TagCode.Title)
                    If title.Length > 50 Then
                        title = title.Substring(0, 47) & "..."
                    End If

                    Dim ctrl As New CustomToolStripMenuItem(title.Replace("&", "&&"), AddressOf albumTrackItem_Click)
                    ctrl.Tag = file
                    playTrack.DropDownItems.Add(ctrl)
                Next
                playTrack.DropDown.ResumeLayout()
                contextMenu.AddRange({New ToolStripSeparator, playTrack})

                Return contextMenu.ToArray
            End Function

            ''' <summary>
            ''' showAlbumName puts the album title into the play item. tracksOnly leaves out the
            ''' play, queue and find items and the four-space indent, leaving only track items. The
            ''' album name is read from files(0), so files must be non-empty when tracksOnly is
            ''' False.
            ''' </summary>
            Private Function GetAlbumContextMenuItems(ByVal files As List(Of MediaFile), ByVal showAlbumName As Boolean, ByVal tracksOnly As Boolean) As ToolStripItem()
                Dim menuItems As New List(Of ToolStripItem)
                If Not tracksOnly Then
                    Dim album As String = files(0)(TagCode.Album)
                    If album.Length = 0 Then
                        album = Localisation.GetTranslation("Main.msg.UnAl", "Unknown Album")
                    ElseIf album.Length > 50 Then
                        album = album.Substring(0, 47) & "..."
                    End If

                    ' PlayAlbum
                    Dim playNow As New CustomToolStripMenuItem( _
                        If(showAlbumName, _
                            String.Format(Localisation.GetTranslation("Main.menu.PlAl{", "Play Album '{0}'"), album.Replace("&", "&&")), _
                            Localisation.GetTranslation("Main.menu.PlAlNo", "Play Album Now")), _
                        AddressOf albumPlayNowItem_Click, files)
                    menuItems.Add(playNow)
                End If

                ' The names are built once and reused for the play, queue-next and queue-last
                ' entries. trackNames(i) always pairs with files(i), which each item stores in
                ' Tag.
                Dim trackNames(files.Count - 1) As String
                For i As Integer = 0 To files.Count - 1
                    Dim file As MediaFile = files(i)
                    Dim discNo As String = file(TagCode.DiscAndTrackNo)
                    ' Example: a disc-and-track value "2" with title "Intro" gives "    2. Intro"
                    ' when tracksOnly is False. An empty disc-and-track value leaves just the
                    ' indented title.
                    If discNo.Length > 0 Then discNo &= ". "

                    Dim title As String = file(TagCode.Title)
                    If title.Length > 50 Then
                        title = title.Substring(0, 47) & "..."
                    End If

                    trackNames(i) = If(tracksOnly, "", "    ") & discNo & title.Replace("&", "&&")
                Next

                ' PlayTrack
                For i As Integer = 0 To trackNames.Length - 1
                    Dim ctrl As New CustomToolStripMenuItem(trackNames(i), AddressOf albumTrackItem_Click)
                    ctrl.Tag = files(i)
                    menuItems.Add(ctrl)
                Next

                If Not tracksOnly Then
                    ' QueueNext
                    Dim menuQueueNext As New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.QuNe", "Queue Next"))
                    menuQueueNext.DropDown.SuspendLayout()
                    ' The whole-album entry is given the full list, which albumQueueNextItem_Click
                    ' reads back from Tag as a List(Of MediaFile). Each per-track entry holds a
                    ' single file.
                    menuQueueNext.DropDownItems.Add(New CustomToolStripMenuItem( _
                        Localisation.GetTranslation("Main.menu.QuAlNe", "Queue Album Next"), AddressOf albumQueueNextItem_Click, files))
                    For i As Integer = 0 To trackNames.Length - 1
                        Dim ctrl As New CustomToolStripMenuItem(trackNames(i), AddressOf albumTrackQueueNextItem_Click)
                        ctrl.Tag = files(i)
                        menuQueueNext.DropDownItems.Add(ctrl)
                    Next
                    menuQueueNext.DropDown.ResumeLayout()

                    ' QueueLast
                    Dim menuQueueLast As New CustomToolStripMenuItem(If(PlayManager.ShuffleEnabled, _
                        Localisation.GetTranslation("Main.menu.QueRand", "Queue Random"), _
                        Localisation.GetTranslation("Main.menu.QuLa.2", "Queue Last")))
                    ' The queue-last labels are chosen from PlayManager.ShuffleEnabled at the
                    ' moment the menu is built; an already-built menu keeps its labels.
                    menuQueueLast.DropDown.SuspendLayout()
                    menuQueueLast.DropDownItems.Add(New CustomToolStripMenuItem(If(PlayManager.ShuffleEnabled, _
                            Localisation.GetTranslation("Main.menu.QueAlbRan", "Queue Album Random"), _
                            Localisation.GetTranslation("Main.menu.QuAlLa", "Queue Album Last")), _
                        AddressOf albumQueueLastItem_Click, files))
                    For i As Integer = 0 To trackNames.Length - 1
                        Dim ctrl As New CustomToolStripMenuItem(trackNames(i), AddressOf albumTrackQueueLastItem_Click)
                        ctrl.Tag = files(i)
                        menuQueueLast.DropDownItems.Add(ctrl)
                    Next
                    menuQueueLast.DropDown.ResumeLayout()

                    menuItems.AddRange({New ToolStripSeparator, menuQueueNext, menuQueueLast})
                    ' Find All Albums appears only when pictures are grouped per track. It filters
                    ' by the album artist of the selected file.
                    If pictureGroupBy = PictureFileGrouping.Track Then
                        menuItems.AddRange({New ToolStripSeparator, _
                            New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.FindAlAlb", "Find All Albums"), AddressOf findAlbumsMenu_Click)})
                    End If
                End If

                Return menuItems.ToArray
            End Function

            ''' <summary>
            ''' Each handler reads back what the builder put in Tag. Album entries hold a List(Of
            ''' MediaFile); track entries hold one MediaFile, which the queue handlers wrap in a
            ''' one-element array.
            ''' </summary>
            Private Sub albumPlayNowItem_Click(sender As Object, e As EventArgs)
                Dim files As List(Of MediaFile) = DirectCast(DirectCast(sender, CustomToolStripMenuItem).Tag, List(Of MediaFile))
                PlayManager.PlayFiles(files, Nothing)
            End Sub

            Private Sub albumQueueNextItem_Click(sender As Object, e As EventArgs)
                Dim files As List(Of MediaFile) = DirectCast(DirectCast(sender, CustomToolStripMenuItem).Tag, List(Of MediaFile))
                PlayManager.PlayFilesNext(files)
            End Sub

            Private Sub albumQueueLastItem_Click(sender As Object, e As EventArgs)
                Dim files As List(Of MediaFile) = DirectCast(DirectCast(sender, CustomToolStripMenuItem).Tag, List(Of MediaFile))
                PlayManager.PlayFilesLast(files)
            End Sub

            Private Sub albumTrackItem_Click(sender As Object, e As EventArgs)
                Dim file As MediaFile = DirectCast(DirectCast(sender, CustomToolStripMenuItem).Tag, MediaFile)
                PlayManager.PlayFile(file, Nothing)
            End Sub

            Private Sub albumTrackQueueNextItem_Click(sender As Object, e As EventArgs)
                Dim item As CustomToolStripMenuItem = DirectCast(sender, CustomToolStripMenuItem)
                Dim file As MediaFile = DirectCast(item.Tag, MediaFile)
                PlayManager.PlayFilesNext({file})
            End Sub

            Private Sub albumTrackQueueLastItem_Click(sender As Object, e As EventArgs)
                Dim item As CustomToolStripMenuItem = DirectCast(sender, CustomToolStripMenuItem)
                Dim file As MediaFile = DirectCast(item.Tag, MediaFile)
                PlayManager.PlayFilesLast({file})
            End Sub

            Private Sub findAlbumsMenu_Click(sender As Object, e As EventArgs)
                ' Uses the current selection rather than the right-clicked picture, and does
                ' nothing when no file is selected.
                Dim file As MediaFile = SelectedFile
                If file Is Nothing Then Return
                MusicBeeApplication.Commands.Invoke(ApplicationCommand.GeneralSetFilter, {TagCode.AlbumArtist, file(TagCode.AlbumArtist)}, Nothing)
            End Sub

#End Region

#Region "Event Handlers"

            ''' <summary>
            ''' The play button state is always reset. With highlighting on, the playing track is
            ''' looked up in the tracks panel first and in the pictures only if that fails, and
            ''' nothing moves while a tag editor is open or visible. With highlighting off, only an
            ''' active expanded panel is told about the new track.
            ''' </summary>
            Private Sub PlayManager_TrackChanged(file As MediaFile)
                SetAlbumPlayButtonState(False)
                If MusicBee.Settings.PanelConfiguration.MainPanel.HighlightPlayingTrack Then
                    If MusicBeeApplication.DialogWindows.IsTagEditorOpen Then Return
                    If MusicBeeMain.IsTagEditorVisible Then Return
                    If parent.tracksPanel Is Nothing OrElse Not parent.tracksPanel.GotoFile(file) Then
                        GotoItem(file, False, True, True)
                    End If
                Else
                    If expandedPanel.Active Then
                        expandedPanel.SetPlayingTrack(file, False, False)
                    End If
                End If
            End Sub

            Private Sub KeyboardHandler_ShiftKeyChanged(keyDown As Boolean)
                SetShowStopButton()
            End Sub

            ''' <summary>
            ''' The stop glyph shows only while Shift alone is held and the play button belongs to
            ''' the current album. The button area is repainted only when this state flips.
            ''' </summary>
            Private Sub SetShowStopButton()
                Dim showStop As Boolean = showStopButton
                showStopButton = (ModifierKeys = Keys.Shift AndAlso albumPlayButtonIsCurrent)
                If showStopButton <> showStop Then Invalidate(albumPlayButtonBounds)
            End Sub

#End Region

#Region "IMediaFileGrid/ISelectablePanel Implementation"

            ''' <summary>
            ''' Scans the header entries in order for the first whose group value is at or after the
            ''' text, or at or before it in descending per-track order. The match is scrolled near
            ''' the top and selected. With no match in expanded mode, the last entry that has a file
            ''' is selected; the view then scrolls to the last entry. Any exception ends the search
            ''' and returns False.
            ''' </summary>
            Public Function Find(ByVal text As String, ByVal startFromSelected As Boolean, ByVal searchType As DataType) As Boolean
                Try
                    ' In expanded mode, the expanded view is first closed by reselecting the
                    ' current picture. The old selection is then cleared so the match becomes the
                    ' only selected index.
                    If expandedPanel.Allowed Then
                        If expandedPanel.Active Then
                            SelectPicture(SelectedItemIndex, False, SelectionType.One, False)
                        End If
                        SelectedIndices.Clear()
                        selectedIndexLookup.Clear()
                    End If

                    Dim searchText As String = text
                    ' A lone "#" is compared as a single space rather than as the "#" character.
                    If (searchText = "#"c) Then
                        searchText = " "
                    End If
                    Dim comparisonTagCode As TagCode = GetGroupByTagCode(False)

                    ' In descending AllFiles order compareSign = -1 flips every comparison below,
                    ' so a match is the first entry at or before the search text rather than at
                    ' or after it. ChrW(65535) is appended only in this case.
                    Dim compareSign As Integer = 1
                    If pictureGroupBy = PictureFileGrouping.Track AndAlso _
                        DefinedSorting.GetSortOrder(parent.SortingOrder) = SortOrder.Descending Then
                        compareSign = -1
                        searchText &= ChrW(65535)
                    End If

                    Dim findYear As Integer
                    ' Date searches compare years; if the text does not parse, findYear stays 0.
                    If searchType = DataType.Date Then Integer.TryParse(text, findYear)
                    Dim nameSort As Boolean = MediaFileComparer.IsNameSortingField(comparisonTagCode)
                    For i As Integer = 0 To headerFileCount - 1
                        Dim headerFile As GroupedFile = headerFiles(i)
                        ' Entries with no File never match and are skipped.
                        If headerFile.File Is Nothing Then Continue For

                        Dim found As Boolean
                        If searchType = DataType.Date Then
                            Dim year As Integer
                            If Not Integer.TryParse(headerFile.File(TagCode.YearOnly), year) Then
                                found = False
                            Else
                                ' Example: searching 1990 ascending matches 1992 but not 1985;
                                ' with compareSign = -1, 1985 gives (1985 - 1990) * -1 = 5 and
                                ' matches, while 1992 does not.
                                found = (year - findYear) * compareSign >= 0
                            End If
                        Else
                            ' The value compared is the entry's ComparableName when it is set.
                            ' Otherwise it is the file's comparable form for name-sorted tags, or
                            ' else the raw tag text. Every comparison ignores case.
                            If headerFile.ComparableName IsNot Nothing Then
                                found = String.Compare(headerFile.ComparableName, searchText, True) * compareSign >= 0
                            ElseIf nameSort Then
                                found = String.Compare(headerFile.File.ComparableValue(comparisonTagCode), searchText, True) * compareSign >= 0
                            Else
                                found = String.Compare(headerFile.File(comparisonTagCode), searchText, True) * compareSign >= 0
                            End If
                        End If

                        If found Then
                            ' Puts the match at the top, minus 3 DPI-scaled pixels of margin and,
                            ' when grouping is on, the header row padding.
                            VerticalScrollPosition = GetPictureLocation(i).Y + paintAutoScrollPosition - Display.DpiScaledPx(3) - If(contentGroupingEnabled, headerRowPaddingHeight, 0)

                            ' In expanded mode the match is only marked as selected, without
                            ' opening the expanded view. Otherwise SelectPicture selects it in the
                            ' usual way.
                            If expandedPanel.Allowed Then
                                ' Select only
                                selectedIndexLookup.Add(i)
                                SelectedIndices.Add(i)
                                lastActiveIndex = i
                                OnSelectedIndexChanged(True)
                                Invalidate()
                            Else
                                SelectPicture(i, True, SelectionType.One, False)
                            End If
                            Me.Focus()
                            Return True
                        End If
                    Next
                    ' No match: walk back from the end past entries without a file and select the
                    ' last one that has a file.
                    If expandedPanel.Allowed Then
                        Dim lastFile As Integer = headerFileCount - 1
                        Do Until headerFiles(lastFile).File IsNot Nothing
                            lastFile -= 1
                        Loop

                        lastActiveIndex = lastFile
                        selectedIndexLookup.Add(lastFile)
                        SelectedIndices.Add(lastFile)
                        OnSelectedIndexChanged(True)
                    End If
                    EnsureVisible(headerFileCount - 1, AnchorStyles.None, 0)
                Catch ex As Exception

                End Try
                Return False
            End Function

            ''' <summary>
            ''' Stepping from file to file only works inside an active expanded panel; otherwise the
            ''' result is False.
            ''' </summary>
            Public Function GotoNextFile(delta As Integer) As Boolean
                If expandedPanel.Active Then Return expandedPanel.GotoNextFile(delta)
                Return False
            End Function

            ''' <summary>
            ''' Focuses the panel, does not treat the file as the playing one, and allows expansion.
            ''' </summary>
            Public Function GotoFile(ByVal [file] As MediaFile) As Boolean
                Return GotoItem([file], True, False, True)
            End Function

            ''' <summary>
            ''' First finds the file's position in sourceFiles, skipping files not set in
            ''' parent.included when pictures are per-track. It then maps that position to a header
            ''' index. The result is False when the file is not found or headerFiles is Nothing.
            ''' </summary>
            Public Function GotoItem(ByVal [file] As MediaFile,
                                     ByVal focus As Boolean,
                                     ByVal gotoPlayingItem As Boolean,
                                     ByVal allowExpand As Boolean) As Boolean
                ' Find song index in panel
                Dim uniqueId As Long = [file].UniqueIdentifier
                Dim index As Integer = -1

                If headerFiles IsNot Nothing Then
                    Dim included As BitArray = If(pictureGroupBy <> PictureFileGrouping.Track, Nothing, parent.included)
                    For i As Integer = 0 To sourceFiles.Length - 1
                        If included Is Nothing OrElse included(i) Then
                            If sourceFiles(i).UniqueIdentifier = uniqueId Then
                                ' Found source index; now find first header image for track
                                index = 0
                                ' Takes the highest header whose SourceIndex is at or before the
                                ' file's position, skipping -1 entries. The scan stops at p = 1,
                                ' so anything earlier falls to index 0. Example: headers starting
                                ' at sources 0, 4 and 9 put a file at source 6 on header 1.
                                For p As Integer = headerFileCount - 1 To 1 Step -1
                                    If (headerFiles(p).SourceIndex <= i) AndAlso _
                                        (headerFiles(p).SourceIndex <> -1) Then

                                        index = p
                                        Exit For
                                    End If
                                Next
                                Exit For
                            End If
                        End If
                    Next
                End If

                If index <> -1 Then
                    ' Reselection is skipped when the found index is already the first selected
                    ' one. It is still done when expansion is allowed but the expanded panel is
                    ' closed.
                    Dim prevIndex As Integer = If(SelectedIndices.Count = 0, -1, SelectedIndices(0))

                    ' The playing path selects and expands, then marks the track as playing in the
                    ' expanded panel. The other path scrolls the picture into view and selects it,
                    ' expanding as allowExpand says. If the artist panel is showing, that panel
                    ' then moves its own selection to the file.
                    If gotoPlayingItem AndAlso expandedPanel.Allowed Then
                        If index <> prevIndex OrElse (expandedPanel.Allowed AndAlso Not expandedPanel.Active) Then
                            SelectPicture(index, True, SelectionType.One, False)
                        End If
                        expandedPanel.SetPlayingTrack([file], False, True)
                    Else
                        EnsureVisible(index, AnchorStyles.None, 0)
                        If index <> prevIndex OrElse (expandedPanel.Allowed AndAlso Not expandedPanel.Active) Then
                            SelectPicture(index, allowExpand, SelectionType.One, False)
                        End If
                        If expandedPanel.Active AndAlso expandedPanel.ArtistPanelShown Then
                            expandedPanel.GotoItem([file], focus)
                        End If
                    End If

                    If focus Then Me.Focus()
                    Return True
                End If
                Return False
            End Function

#End Region

            ''' <summary>
            ''' The album play button is repainted on every state change. The expanded panel's
            ''' playing marker is refreshed only when entering or leaving pause, and it is cleared
            ''' on stop.
            ''' </summary>
            Private Sub PlayManager_PlayStateChanged(ByVal oldState As PlayState, ByVal newState As PlayState)
                If Not albumPlayButtonBounds.IsEmpty Then
                    Invalidate(albumPlayButtonBounds)
                End If

                If Not expandedPanel.Active Then Return

                If (oldState = PlayState.Paused) OrElse (newState = PlayState.Paused) Then
                    expandedPanel.SetPlayingTrack(Player.CurrentMedia, True, False)
                End If
                If newState = PlayState.Stopped Then
                    expandedPanel.SetPlayingTrack(Nothing, False, False)
                End If
            End Sub

            ''' <summary>
            ''' Whatever files or field changed, the whole panel is reset on the UI thread. The
            ''' cache is emptied, the painter offset is set to the current scroll position, and the
            ''' play button state is reset.
            ''' </summary>
            Public Sub RefreshFiles(ByVal files As IList(Of MediaFile), ByVal updatedField As TagCode)
                MusicBeeApplication.Invoke(Sub()
                                               ClearPictureCache()
                                               paintAutoScrollPosition = VerticalScrollPosition ' Reset painter offset
                                               SetAlbumPlayButtonState(False)
                                               ' The pictures are read again on the next paint.
                                               Invalidate(False)
                                           End Sub)
            End Sub

        End Class

#Region "Types - ArtworkTrackDetailsGrid"

        ''' <summary>
        ''' Starts with no single-album view and no album sort. Only the sidebar class routes column
        ''' sort changes to OnColumnSortOrderChanging.
        ''' </summary>
        Private NotInheritable Class ArtworkTrackDetailsGrid
            Inherits MainMediaListView

            Sub New(classId As ControlClassId)
                MyBase.New(classId)

                ShowSingleAlbum = False
                AlbumSortColumns = {}
                AlbumSortOverride = Media.DefinedSortOrder.None
                If classId = ControlClassId.ArtworkPanelSideBar Then
                    columnSortHandler = AddressOf OnColumnSortOrderChanging
                End If
            End Sub

            ''' <summary>
            ''' In single-album mode the current sort becomes the album sort. The artist-page list
            ''' then writes its fields and grouping to the artwork panel's sidebar settings,
            ''' choosing the tracks or artists grouping slot by PictureGroupBy, while other classes
            ''' use the base defaults. Outside single-album mode, the artist-page list also saves
            ''' its sort columns and sort override there.
            ''' </summary>
            Protected Overrides Sub UpdateDefaultSettings()
                If ShowSingleAlbum Then
                    AlbumSortColumns = SortColumns
                    AlbumSortOverride = Me.Settings.SortOverride
                    If Me.ClassId <> ControlClassId.ArtistPageArtworkTrackDetailsList Then
                        MyBase.UpdateDefaultSettings()
                        Return
                    End If

                    MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarFields = Me.Settings.Fields
                    If PictureGroupBy = PictureFileGrouping.Track Then
                        MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarTracksGroupingField = Me.Settings.GroupingField
                    Else
                        MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarArtistsGroupingField = Me.Settings.GroupingField
                    End If
                Else
                    If Me.ClassId = ControlClassId.ArtistPageArtworkTrackDetailsList Then
                        MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarFields = Me.Settings.Fields
                        If PictureGroupBy = PictureFileGrouping.Track Then
                            MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarTracksGroupingField = Me.Settings.GroupingField
                        Else
                            MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarArtistsGroupingField = Me.Settings.GroupingField
                        End If

                        MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarSortColumns = SortColumns
                        MusicBee.Settings.PanelConfiguration.ArtworkPanel.TracksList.SideBarSortOverride = Me.Settings.SortOverride
                    Else
                        MyBase.UpdateDefaultSettings()
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Reordering or resizing columns calls the base UpdateDefaultSettings directly, so the
            ''' override above, with its sidebar writes, does not run for these changes.
            ''' </summary>
            Protected Overrides Sub OnColumnsReordered(e As Controls.ColumnsReorderedEventArgs)
                MyBase.OnColumnsReordered(e)
                UpdateConfiguration(False)
                MyBase.UpdateDefaultSettings()
            End Sub

            Protected Overrides Sub OnColumnWidthChanged(e As ColumnWidthChangedEventArgs)
                MyBase.OnColumnWidthChanged(e)
                MyBase.UpdateDefaultSettings()
            End Sub

            ''' <summary>
            ''' Settings must be saved before they are handed to mediaGrid, and the panel reloads only
            ''' afterwards so it uses the new sort.
            ''' </summary>
            Private Sub OnColumnSortOrderChanging()
                UpdateDefaultSettings()
                mediaGrid.Settings = Me.Settings
                ReloadPanel(Nothing)
            End Sub

        End Class

#End Region

#End Region

    End Class

#End Region

#Region "Class MainMediaListView"

    Partial Private Class MainMediaListView
        Inherits MediaListView
        Implements IMainMediaFilePanel

#Region "Class MainMediaListViewGrid"

        Partial Private NotInheritable Class MainMediaListViewGrid
            Inherits MediaListViewGrid

            ''' <summary>
            ''' Flags this grid as part of the main window through parentIsMainWindow.
            ''' </summary>
            Public Sub New(parent As MainMediaListView)
                MyBase.New(parent)

                parentIsMainWindow = True
            End Sub

            ''' <summary>
            ''' The status summary is refreshed only when the base call returns True.
            ''' </summary>
            Public Overrides Function SelectUntickedFiles() As Boolean
                If MyBase.SelectUntickedFiles() Then
                    SetFileSummary()
                    Return True
                End If
                Return False
            End Function

            ''' <summary>
            ''' An empty summary is shown when there are no source files.
            ''' </summary>
            Public Overrides Sub SetFileSummary()
                ' ensure this doesn't get called if playlist tracks panel is a swap control and currently disposed
                If parent.ClassId = ControlClassId.TagManager AndAlso parent.Parent Is Nothing Then Return
                If SourceFiles Is Nothing Then
                    SetStatusSummaryText("")
                Else
                    SetStatusSummaryText(GetFileSummary(False))
                End If
            End Sub

            ''' <summary>
            ''' Allowed once the pointer is more than 16 DPI-scaled pixels left of where the drag
            ''' began and no sidebar popup is open. If the playing-tracks or navigator control sits
            ''' in the left main panel, the pointer must also be left of minus half of panels(2)'s
            ''' width. Example: with panels(2) 300 px wide, the pointer must be left of x = -150.
            ''' </summary>
            Public Overrides Function ShowDragToLeftSidebarPopup() As Boolean
                Dim mousePos As Point = PointToClient(MousePosition)

                Dim allow As Boolean = (mousePos.X < dragStartMousePos.X - Display.DpiScaledPx(16)) ' allow user to drag back before popup appears
                If allow Then
                    Dim panelId As ApplicationPanelId
                    If (TryFindControl(ControlClassId.PlayingTracks, panelId) AndAlso panelId = ApplicationPanelId.LeftMainPanel) OrElse _
                        (TryFindControl(ControlClassId.Navigator, panelId) AndAlso panelId = ApplicationPanelId.LeftMainPanel) Then

                        allow = (mousePos.X < -panels(2).Width \ 2) ' prevent popup if panel is floating
                    End If
                End If
                Return allow AndAlso (sidePanelPopup Is Nothing)
            End Function

            ''' <summary>
            ''' The main window's shared removal routine runs for the content location before the
            ''' base removal.
            ''' </summary>
            Protected Overrides Sub RemoveSelectedFiles(ByVal files As List(Of MediaFile), forcePermanentDelete As Boolean)
                MusicBeeMain.RemoveSelectedFiles(Settings.ContentLocation, files, forcePermanentDelete)

                MyBase.RemoveSelectedFiles(files, forcePermanentDelete)
            End Sub

            Protected Overrides Sub CreateContextMenu()
                ' The menu is created for this grid's content location type.
                contextMenu = New MainMediaContextMenu(Me, Settings.ContentLocation.Type)
            End Sub

        End Class
#End Region

    End Class

#End Region


End Class
