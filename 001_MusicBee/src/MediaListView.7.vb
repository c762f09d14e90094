' Implements the list grid's selection, double-click playback, type-ahead find, queue and skip
' edits, row-to-source index mapping, and drag and drop with sidebar popups. Every routine reads
' the parallel row arrays backingRowList and backingFileList. Selection changes go through
' SelectedIndices or SetSelectedIndices, and results are reported back through the owning parent's
' callbacks. Playback and queue changes go to Media.PlayManager. Type-ahead keeps searchFor and
' lastKeyPressTime between key presses. Drag handling keeps dragStartTimer and sidePanelHoverTimer
' between drag events: OnDragStarting creates the first timer before the base drag runs and
' disposes it when that returns.
Imports System.Runtime.InteropServices
Imports System.Linq
Imports MusicBee.SettingsPages.OptionSubPages
Imports System.Drawing.Imaging
Imports System.Collections.ObjectModel
Imports MusicBee.Controls

Partial Class MediaListView
    Inherits Controls.ListView
    Implements IMediaFileGrid

    Protected Partial Class MediaListViewGrid
        Inherits Controls.ListView.VirtualListViewGrid

        ''' <summary>
        ''' Shadows hides the base class's Settings member, so code in this class sees the
        ''' MediaListViewSettings type with its list type, content location and grouping options.
        ''' Code that reaches the grid through a base-class reference gets the base member instead.
        ''' </summary>
        Public Shadows Settings As MediaListViewSettings

        ''' <summary>
        ''' Starts at the picture's top row and walks forward while rows keep the same GroupId,
        ''' collecting every row whose file is displayed. For example, if group 3 covers rows 10 to
        ''' 14 and row 12 holds no displayed file, rows 10, 11, 13 and 14 are selected. When album
        ''' files are compressed and the group has hidden files, the group id is also recorded so
        ''' the hidden files count as selected.
        ''' </summary>
        Protected Sub SelectFilesAssociatedToPicture(pictureTopRowInfo As RowInformation)
            Dim index As Integer = pictureTopRowInfo.PictureTopRowIndex
            Dim indicesToBeSelected As New List(Of Integer)

            ' find all files associated to the picture and add them to 'indicesToBeSelected'
            Dim transientAlbumIndex As Integer = -1
            ' The same index is used on backingRowList and backingFileList, so the two arrays must
            ' line up row for row.
            Do While index < backingRowList.Length
                If backingRowList(index).GroupId <> pictureTopRowInfo.GroupId Then
                    If compressAlbumFiles AndAlso GetHiddenFilesCount(pictureTopRowInfo.GroupId) > 0 Then
                        transientAlbumIndex = pictureTopRowInfo.GroupId
                    End If
                    Exit Do
                ElseIf backingFileList(index).IsFileDisplayed Then
                    indicesToBeSelected.Add(index)
                End If
                index += 1
            Loop
            ' If the group runs to the last row, the loop ends without reaching the Exit Do
            ' branch, so the hidden-files check has to be repeated here.
            If index = backingRowList.Length AndAlso compressAlbumFiles AndAlso GetHiddenFilesCount(pictureTopRowInfo.GroupId) > 0 Then
                transientAlbumIndex = pictureTopRowInfo.GroupId
            End If

            ' Do not change selection if right mouse button is pressed and all files associated to the picture are already selected 
            If Control.MouseButtons = System.Windows.Forms.MouseButtons.Right Then
                ' A right-click on a picture keeps an existing selection that already covers the
                ' whole group, so the context menu acts on it. An empty group leaves allSelected
                ' True and also exits here.
                Dim allSelected As Boolean = True
                For Each i In indicesToBeSelected
                    If Not SelectedIndices.Contains(i) Then
                        allSelected = False
                        Exit For
                    End If
                Next
                If allSelected Then Exit Sub
            End If

            ' apply selected indices
            ApplySelectedIndices(indicesToBeSelected)
            ' The group id, not a row index, goes into hiddenSelectedIndices. It is added after
            ' the visible rows have been applied.
            If transientAlbumIndex <> -1 Then hiddenSelectedIndices.Add(transientAlbumIndex)
            parent.OnGridSelectedIndexChanged(New SelectedIndexChangedEventArgs)
        End Sub

        ''' <summary>
        ''' Only a plain Ctrl, compared by equality so Ctrl+Shift does not count, toggles the block.
        ''' If every index is already selected they are all removed, otherwise the missing ones are
        ''' added. Without Ctrl the selection is replaced outright.
        ''' </summary>
        Private Sub ApplySelectedIndices(ByVal indices As List(Of Integer))
            If Control.ModifierKeys = Keys.Control Then
                Dim allIndicesSelected As Boolean = True
                For Each i In indices
                    If Not SelectedIndices.Contains(i) Then
                        allIndicesSelected = False
                        Exit For
                    End If
                Next
                For Each i In indices
                    If allIndicesSelected Then
                        SelectedIndices.Remove(i)
                    Else
                        If Not SelectedIndices.Contains(i) Then SelectedIndices.Add(i)
                    End If
                Next
                Invalidate()
            Else
                SetSelectedIndices(indices)
            End If
        End Sub

        ''' <summary>
        ''' Returns False when no displayed file is unticked, or when the selection already holds
        ''' exactly the unticked rows. Equal counts plus every selected index being in the unticked
        ''' list means the sets match. Otherwise the selection is replaced and True is returned.
        ''' </summary>
        Public Overridable Function SelectUntickedFiles() As Boolean
            Dim untickedRows As New List(Of Integer)
            For i = 0 To backingFileList.Length - 1
                Dim ifile As IndexedMediaFile = backingFileList(i)
                If ifile.IsFileDisplayed AndAlso Not ifile.File.IsTicked Then untickedRows.Add(i)
            Next
            If untickedRows.Count = 0 Then
                Return False
            Else
                If untickedRows.Count = SelectedIndices.Count Then
                    Dim sameSelection As Boolean = True
                    For Each sel In SelectedIndices
                        If Not untickedRows.Contains(sel) Then
                            sameSelection = False
                            Exit For
                        End If
                    Next
                    If sameSelection Then Return False
                End If
                SetSelectedIndices(untickedRows)
                Return True
            End If
        End Function

        Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            ' The context menu is created on first use by asking the parent. If the parent returns
            ' Nothing, nothing is shown and creation is tried again on the next right-click.
            If e.Button = Windows.Forms.MouseButtons.Right Then
                ' create the context menu
                If contextMenu Is Nothing Then CreateContextMenu()
                If contextMenu IsNot Nothing Then
                    contextMenu.Show(Me, e.Location)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Overridable so a derived grid can supply its menu by another route than the parent.
        ''' </summary>
        Protected Overridable Sub CreateContextMenu()
            contextMenu = parent.OnGridContextMenuBeforeCreate()
        End Sub

        Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
            MyBase.OnMouseDoubleClick(e)

            ' Alt is read at the time of the double-click and decides between queueing next and
            ' normal playback. Nothing happens unless at least one file is selected and the first
            ' one can be found on disk.
            Dim alt As Boolean = ((Control.ModifierKeys And Keys.Alt) = Keys.Alt)
            MusicBeeMain.StatusActivityText = ""

            ' get the first selected file
            Dim files As ItemList(Of Media.MediaFile) = Me.SelectedFiles
            If files.Count > 0 AndAlso Media.FileHelper.CheckFileExistsAndLocate(files(0), True) Then
                ' In an unfiltered Now Playing list each row maps straight to a play position. The
                ' row is played in place via its SourceIndex, and the previously highlighted
                ' playing row is repainted first.
                If Settings.ContentLocation.Type = ContentType.NowPlaying AndAlso Not sourceFilesFiltered Then
                    ' play track in now playing list just at the index clicked, rather than try to rebuild the play list
                    If currentPlayingTrackIndex <> -1 Then
                        parent.InvalidateGridItem(currentPlayingTrackIndex)
                        currentPlayingTrackIndex = -1
                    End If
                    Media.PlayManager.PlayAt(backingFileList(SelectedIndex).SourceIndex, Settings.NowPlayingShowUpcoming)
                Else
                    ' get the selected indices and update the playing list
                    If alt Then
                        Media.PlayManager.PlayFilesNext(files)
                    Else
                        Dim action As Media.PlayAction
                        If Media.Player.PlayState = Media.PlayState.Playing Then
                            action = MusicBee.Settings.PlayerSettings.List.WhenStartedAction
                        Else
                            action = MusicBee.Settings.PlayerSettings.List.WhenStoppedAction
                        End If

                        ' support play album cover only
                        Dim hitInfo As ListViewHitInfo = GetHitInformation(e.Location)
                        ' The selection is run through GetSelectedFilesForPlayback in every case
                        ' except one. It is kept exactly as selected only when the list is a large
                        ' album-and-tracks list, the click hit column 0 on a row that belongs to a
                        ' picture block, the action is PlayNow, and the
                        ' play-clicked-album-cover-only option is on.
                        If (Settings.ListType <> MediaListType.LargeAlbumAndTracks OrElse hitInfo.ColumnIndex <> 0 OrElse hitInfo.ItemIndex = -1 OrElse backingRowList(hitInfo.ItemIndex).PictureTopRowIndex = -1) OrElse action <> Media.PlayAction.PlayNow OrElse Not MusicBee.Settings.PlayerSettings.List.PlayClickedAlbumCoverOnly Then
                            files = Me.GetSelectedFilesForPlayback(action, files)
                        End If

                        Media.PlayManager.PlayFiles(files, Settings.ContentLocation)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Public entry point that builds the playback list from the current selection.
        ''' </summary>
        Public Overloads Function GetSelectedFilesForPlayback(ByVal action As Media.PlayAction) As ItemList(Of Media.MediaFile)
            Return Me.GetSelectedFilesForPlayback(action, Me.SelectedFiles)
        End Function

        ''' <summary>
        ''' Expands or filters the selection depending on content type, play action and the
        ''' list-reset option. The result is what the double-click and external callers pass to the
        ''' player.
        ''' </summary>
        Private Overloads Function GetSelectedFilesForPlayback(ByVal action As Media.PlayAction, ByVal files As ItemList(Of Media.MediaFile)) As ItemList(Of Media.MediaFile)

            ' some specific handling of making list of files for playback, if is podcast that is not downloaded yet
            If Settings.ContentLocation.Type = ContentType.Podcast AndAlso files.Count = 1 AndAlso TypeOf files(0) Is Media.PodcastEpisode Then
                ' AndAlso binds tighter than OrElse. The test therefore reads as
                ' ClearListAndPlayAll, or ClearListAndPlaySelected with an episode whose Guid is
                ' Nothing.
                If MusicBee.Settings.PlayerSettings.List.ListResetAction = Media.ListResetAction.ClearListAndPlayAll OrElse
                 MusicBee.Settings.PlayerSettings.List.ListResetAction = Media.ListResetAction.ClearListAndPlaySelected AndAlso DirectCast(files(0), Media.PodcastEpisode).Guid Is Nothing Then

                    'get the complete episode collection of the corresponding podcast and add the selected one if not existing
                    Dim selectedEpisode As Media.MediaFile = files(0)
                    Dim subscription As Media.Subscription = Media.SubscriptionManager.GetSubscription(DirectCast(selectedEpisode, Media.PodcastEpisode).SubscriptionId)
                    ' A subscription that can't be found falls back to playing just the selected
                    ' episode.
                    If subscription Is Nothing Then Return Media.PlayManager.GetPlayableList(files)
                    Dim allEpisodes As New List(Of Media.PodcastEpisode)(subscription.Episodes)

                    ' The new List holds its own copy of the episode references. Reversing it
                    ' leaves the subscription's own order untouched.
                    allEpisodes.Reverse()

                    'remove link of undownloaded and not selected episodes
                    'get the selected index into complete collection.
                    Dim selectedIndex As Integer = -1
                    For index As Integer = 0 To allEpisodes.Count - 1
                        Dim episode As Media.PodcastEpisode = allEpisodes.Item(index)
                        ' An episode that is not accessible is swapped in the local list for the
                        ' object returned by Clone. Its status and Url are then changed on that
                        ' object so it can be played from its origin URL.
                        If episode.Status = Media.MediaFileStatus.NotAccessible Then
                            episode = CType(episode.Clone, Media.PodcastEpisode)
                            allEpisodes.Item(index) = episode
                            episode.Status = Media.MediaFileStatus.Opened
                            episode.Url = episode.OriginUrl
                        End If
                        ' The selected episode's position wins. Until it is reached, the first
                        ' newly downloaded episode holds the index. With [A new, B, C selected]
                        ' the index is 0 at A and then 2 at C. If no episode matches, it stays -1.
                        If episode.FileId = selectedEpisode.FileId Then
                            selectedIndex = index
                        ElseIf selectedIndex = -1 AndAlso episode.NewDownloaded Then
                            selectedIndex = index
                        End If
                    Next
                    ' The computed index travels with the episode list inside the ItemList before
                    ' playable files are filtered.
                    files = Media.PlayManager.GetPlayableList(New ItemList(Of Media.MediaFile)(allEpisodes, selectedIndex))
                    Return files
                End If
            End If

            ' handle the cases that there are no selected files and we are not in the trackSearch/Radio media lists, which are a special case
            If Settings.ContentLocation.Type <> ContentType.TrackSearch AndAlso Settings.ContentLocation.Type <> ContentType.Radio Then

                ' For PlayNow, an empty selection falls back to the displayed files. A single
                ' selection under ClearListAndPlayAll is widened through SelectedOrDisplayedFiles.
                ' Both results are then filtered to playable files. Other actions only get the
                ' empty-selection fallback and no filtering.
                If action = Media.PlayAction.PlayNow Then
                    ' action is 'play'...
                    If files.Count = 0 Then
                        ' action is 'play', no selected files.  Get the files checked or displayed
                        files = Me.DisplayedFiles
                    ElseIf MusicBee.Settings.PlayerSettings.List.ListResetAction = Media.ListResetAction.ClearListAndPlayAll AndAlso files.Count = 1 Then
                        ' action is 'play', a single ticked or displayed file, and the play option is just single selected files
                        files = Me.SelectedOrDisplayedFiles(2)
                    End If

                    ' check the files
                    files = Media.PlayManager.GetPlayableList(files)

                ElseIf files.Count = 0 Then
                    ' no selected files, get the files checked or displayed
                    files = Me.DisplayedFiles
                End If

            End If

            Return files
        End Function

        ''' <summary>
        ''' In SourceFileIndex mode each row index becomes a play position. Without upcoming tracks
        ''' shown, that is the row's SourceIndex. With them shown, it is PlayManager.GetNextIndex of
        ''' the row, first converted to a displayed-file count in small album-and-tracks lists. The
        ''' other mode only applies that conversion.
        ''' </summary>
        Public Function GetSelectedIndices(ByVal indexType As SelectedIndexType) As Integer()
            ' get the selected indices and update the playing list
            Dim indices As Integer() = Me.SelectedIndices.ToArray()
            If indexType = SelectedIndexType.SourceFileIndex Then
                ' add the play index to the values
                For i As Integer = 0 To indices.Length - 1
                    Dim index As Integer = indices(i)
                    If Not Settings.NowPlayingShowUpcoming Then
                        indices(i) = backingFileList(index).SourceIndex
                    Else
                        If Settings.ListType = MediaListType.SmallAlbumAndTracks Then
                            index = GetAlbumAndTracksAdjustedIndex(index)
                        End If
                        indices(i) = Media.PlayManager.GetNextIndex(index)
                    End If
                Next
            Else
                If Settings.NowPlayingShowUpcoming AndAlso Settings.ListType = MediaListType.SmallAlbumAndTracks Then
                    For i As Integer = 0 To indices.Length - 1
                        indices(i) = GetAlbumAndTracksAdjustedIndex(indices(i))
                    Next
                End If
            End If

            Return indices
        End Function

        ' adjust the list indexes to play if it is a small album and tracks list
        Private Function GetAlbumAndTracksAdjustedIndex(ByVal index As Integer) As Integer
            ' Counts the rows before index whose IsFileDisplayed is True. If rows 0 and 3 show no
            ' file and rows 1, 2 and 4 do, index 4 gives 2.
            Dim adjusted As Integer = 0
            For i As Integer = 0 To index - 1
                If backingFileList(i).IsFileDisplayed Then adjusted += 1
            Next
            Return adjusted
        End Function

        Public Function GetSelectedFileCount() As Integer
            Return Me.SelectedIndices.Count
        End Function

        Public Function GotoNextFile(ByVal delta As Integer) As Boolean
            ' Passing no modifier keys moves the selection without extending it.
            Return GotoNextItem(delta, Keys.None, Keys.None)
        End Function

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            MyBase.OnKeyDown(e)

            ' Delete is always consumed. Files are removed only when something is selected and the
            ' application is not locked. Shift, or a Computer Files view, forces permanent
            ' deletion.
            If e.KeyCode = Keys.Delete Then
                e.SuppressKeyPress = True
                e.Handled = True
                If Me.SelectedIndices.Count > 0 AndAlso Not MusicBee.Settings.EnvironmentSettings.ApplicationLocked Then
                    RemoveSelectedFiles(SelectedFiles, e.Shift OrElse Settings.ContentLocation.Type = ContentType.ComputerFiles)
                End If
            End If
        End Sub

        Protected Overridable Sub RemoveSelectedFiles(files As List(Of Media.MediaFile), forcePermanentDelete As Boolean)
            parent.OnFilesDeleted(files, forcePermanentDelete)
        End Sub

        Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
            MyBase.OnKeyPress(e)

            If Not Char.IsControl(e.KeyChar) Then
                ' Ticks are 100 ns units, so dividing by TicksPerMillisecond gives milliseconds. A
                ' key 1200 ms after the previous one is appended to the search text; after more
                ' than 1500 ms the search restarts from this character.
                Dim nextKeyPress As Long = (Date.UtcNow.Ticks - lastKeyPressTime) \ TimeSpan.TicksPerMillisecond
                If nextKeyPress > 1500 Then
                    searchFor = e.KeyChar
                Else
                    searchFor &= e.KeyChar
                End If
                Find(searchFor, False)
            End If
            e.Handled = True
            ' The time is stamped for control keys too, so they also extend the typing window. The
            ' key press is always marked handled.
            lastKeyPressTime = Date.UtcNow.Ticks
        End Sub

        ''' <summary>
        ''' Type-ahead and jump search. The field comes from the first sort field, the grouping
        ''' field or the album layout. Rows are scanned from after the selection, or from the top,
        ''' wrapping once. The first match is selected and scrolled into view. Returns False without
        ''' searching when an unsorted, sortable view needs sorting first.
        ''' </summary>
        Public Function Find(ByVal text As String, ByVal startFromSelected As Boolean, Optional ByVal searchType As DataType = DataType.String) As Boolean

            ' find out the tag and set the search mode
            Dim searchTag As Media.TagCode
            Dim direction As Integer

            ' get the sort order to allow finding by the fixed sort field of the view
            Dim sort As List(Of Media.FieldSortOrder)
            If Settings.SortOverride = Media.DefinedSortOrder.None Then
                sort = parent.SortFields
            Else
                sort = Media.DefinedSorting.GetSortingFields(Settings.SortOverride, True)
            End If
            ' A track-detail list that has no sort order but does have grouping is searched by its
            ' grouping field, ascending.
            If sort.Count = 0 AndAlso Settings.GroupingField <> Media.TagCode.None AndAlso Settings.ListType = MediaListType.TrackDetail Then sort.Add(New Media.FieldSortOrder(Settings.GroupingField, SortOrder.Ascending))

            If sort.Count > 0 Then
                searchTag = sort(0).Field
                direction = If(sort(0).SortOrder = SortOrder.Descending, -1, 1)
                ' Artwork sorting has no text to match, so the album artist is searched instead.
                If searchTag = Media.TagCode.Artwork Then
                    searchTag = Media.TagCode.AlbumArtist
                End If
            ElseIf Settings.ListType = MediaListType.LargeAlbumAndTracks Then
                searchTag = Settings.AlbumAndTracksLayout.Field(0)
                direction = 1
            Else
                ' no sort order, if view is not sortable then force a sort so that the find operation is consistent
                If Not startFromSelected AndAlso Settings.AllowSortOverride Then
                    ' Exit Function here leaves the Boolean result at its default, False.
                    ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Main.msg.Thmipantos", "The main panel needs to be sorted to jump to a file."))
                    Exit Function
                End If

                direction = 1
            End If

            ' setup some search helpers
            Dim searchText As String = text.ToLower()
            ' For a jump to "#", the ordered comparison looks for a single space rather than the
            ' literal "#" character.
            If Not startFromSelected AndAlso text = "#" Then
                searchText = " "
            End If
            If direction = -1 Then
                ' In a descending list, a match means the value compares at or below the search
                ' text. U+FFFF, the highest UTF-16 code unit, is appended to the search text for
                ' this case.
                searchText &= ChrW(&HFFFF)
            End If
            ' A leading space lets artist, album artist and title values match at the start of any
            ' later word. Typing "beat" finds " Beat" inside "The Beatles".
            Dim searchTextSort As String = " " & text
            Dim isDateType As Boolean = (searchType = DataType.Date)

            ' flags to select search routine
            Dim searchMultiple As Boolean = False
            Dim sortedByComparableValue As Boolean = False
            Dim searchFields As Media.TagCode()

            ' multiple fields need to be searched, due to artist lists, or out of sort field values, or thumb fields
            If Settings.ListType = MediaListType.Thumbnail Then

                ' Thumbnail views search the searchable left-hand thumb fields. When grouping is
                ' allowed, they also search Album and the grouping field, without adding the
                ' grouping field twice.
                searchMultiple = True
                Dim list As New List(Of Media.TagCode)  ' fields to search
                For i As Integer = 0 To Settings.ThumbListFieldsLeft.Length - 1
                    Dim field As Media.TagCode = Settings.ThumbListFieldsLeft(i)
                    If Media.Fields.SearchFields(field) Then list.Add(field)
                Next
                If Settings.ThumbListAllowGrouping Then
                    list.Add(Media.TagCode.Album)    ' group field
                    If Settings.GroupingField <> Media.TagCode.None AndAlso Not list.Contains(Settings.GroupingField) Then
                        list.Add(Settings.GroupingField)
                    End If
                End If
                searchFields = list.ToArray()

            ElseIf searchTag = Media.TagCode.None OrElse searchTag = Media.TagCode.Rank Then

                ' With no usable sort field, or a Rank sort, the displayed columns are searched
                ' from last to first. Column 0 is left out because the loop stops at 1.
                searchMultiple = True
                Dim list As New List(Of Media.TagCode)  ' fields to search
                For i As Integer = Settings.Fields.Length - 1 To 1 Step -1
                    Dim field As Media.TagCode = Settings.Fields(i).Code
                    If Media.Fields.SearchFields(field) Then list.Add(field)
                Next
                searchFields = list.ToArray()

            Else
                ' Name-sorting fields are compared by their ComparableValue so the search follows
                ' the same order as the sort.
                sortedByComparableValue = Media.MediaFileComparer.IsNameSortingField(searchTag)

            End If

            ' if searching from the end isn't required, get the starting loop index and and search for '#'
            Dim index As Integer
            ' The loop increments before reading, so starting at the selected row checks the row
            ' after it first. Starting at -1 checks row 0 first.
            If startFromSelected AndAlso SelectedIndex <> -1 Then
                index = SelectedIndex
            Else
                index = -1
            End If

            ' do the search
            Dim found As Boolean
            ' count limits the scan to one full pass with wrap-around. With 5 rows and row 3
            ' selected, rows 4, 0, 1, 2 and 3 are checked.
            Dim count As Integer = backingFileList.Length
            While count > 0

                count -= 1
                index += 1
                If index >= backingFileList.Length Then index = 0
                If backingFileList(index).IsFileDisplayed Then
                    Dim f As Media.MediaFile = backingFileList(index).File

                    If isDateType Then

                        ' date search
                        Dim s As String
                        Select Case searchTag
                            Case Media.TagCode.YearOnly, Media.TagCode.Year, Media.TagCode.Decade
                                ' Year-like tags are compared through the YearOnly value, using
                                ' the same direction rule as text.
                                found = String.Compare(f(Media.TagCode.YearOnly), searchText, StringComparison.CurrentCultureIgnoreCase) * direction >= 0
                            Case Else
                                s = f(searchTag)
                                ' A 4-character numeric value is compared as a year string. Other
                                ' values must parse as a date whose year lies between 1000 and
                                ' 2099.
                                If s.Length = 4 Then
                                    Dim i As UInt16
                                    If UInt16.TryParse(s, i) Then
                                        found = String.Compare(s, searchText, StringComparison.CurrentCultureIgnoreCase) * direction >= 0
                                    End If
                                Else
                                    Dim parsedDate As Date
                                    If Date.TryParse(s, parsedDate) Then
                                        If parsedDate.Year > 999 AndAlso parsedDate.Year < 2100 Then
                                            s = parsedDate.Year.ToString
                                            found = String.Compare(s, searchText, StringComparison.CurrentCultureIgnoreCase) * direction >= 0
                                        End If
                                    End If
                                End If
                        End Select

                    ElseIf searchMultiple Then

                        ' multiple field searching
                        For i As Integer = 0 To searchFields.Length - 1
                            Dim field As Media.TagCode = searchFields(i)
                            Dim value As String = f(field)
                            ' Any field starting with the typed text matches. Artist and title
                            ' fields also match a word start anywhere in the value.
                            If value.StartsWith(text, StringComparison.CurrentCultureIgnoreCase) Then
                                found = True
                                Exit For
                            ElseIf field = Media.TagCode.Artists OrElse field = Media.TagCode.ArtistsWithPerformerRole OrElse field = Media.TagCode.AlbumArtist OrElse field = Media.TagCode.Title Then
                                If value.IndexOf(searchTextSort, StringComparison.CurrentCultureIgnoreCase) <> -1 Then
                                    found = True
                                    Exit For
                                End If
                            End If
                        Next

                    Else

                        ' single field searching
                        Dim value As String
                        If sortedByComparableValue Then
                            value = f.ComparableValue(searchTag)
                        Else
                            value = f(searchTag)
                        End If
                        Dim localDirection As Integer = direction
                        ' Empty values never match. Searching from the selection needs a prefix
                        ' match on the typed text. Otherwise the first row whose value is at or
                        ' past the search text in sort order is taken. In an ascending list,
                        ' typing "m" lands on "Madonna", or on "Nirvana" if nothing starts with M.
                        If value.Length = 0 Then
                            found = False
                        ElseIf startFromSelected Then
                            found = value.StartsWith(text, StringComparison.CurrentCultureIgnoreCase)
                        Else
                            found = String.Compare(value, searchText, StringComparison.CurrentCultureIgnoreCase) * localDirection >= 0
                        End If

                    End If

                    ' if we have a match, then break
                    If found Then Exit While
                End If

            End While

            ' update the UI
            If found Then
                SelectedIndex = index
                ' Large album-and-tracks lists scroll to two rows above the match so more of the
                ' album block shows.
                EnsureVisible(If(Settings.ListType <> MediaListType.LargeAlbumAndTracks, index, index - 2), Integer.MaxValue)
            ElseIf startFromSelected Then
                ' A failed search from the selection clears the selection.
                SelectedIndex = -1
            Else
                ' A failed ordered search means the text sorts after every value, so the list
                ' scrolls to the last row.
                index = backingFileList.Length - 1
                EnsureVisible(index, Integer.MaxValue)
            End If

            ' update status
            Return found

        End Function

        Public Overrides Function IsRowSelectable(ByVal rowIndex As Integer) As Boolean
            ' Album-and-tracks lists allow only rows holding a displayed file, and return False
            ' while there is no backing list. Without grouping, any row in range is selectable.
            If (Settings.ListType = MediaListType.LargeAlbumAndTracks OrElse Settings.ListType = MediaListType.SmallAlbumAndTracks) Then
                Return If(backingFileList Is Nothing, False, rowIndex >= 0 AndAlso rowIndex < backingFileList.Length AndAlso backingFileList(rowIndex).IsFileDisplayed)
            End If

            If Settings.GroupingField = Media.TagCode.None Then Return rowIndex >= 0 AndAlso rowIndex < ItemCount

            Return rowIndex >= 0 AndAlso rowIndex < ItemCount AndAlso backingFileList(rowIndex).IsFileDisplayed
        End Function

        ''' <summary>
        ''' Maps each selected row to its play position and repaints the row. All positions are then
        ''' removed from the queue in a single call.
        ''' </summary>
        Public Sub RemoveSelectedFilesFromQueue()
            Dim i As New List(Of Integer)
            For Each s As Integer In SelectedIndices
                i.Add(backingFileList(s).SourceIndex)
                Invalidate(ItemBounds(s))
            Next
            Media.PlayManager.QueueRemoveAt(i)
        End Sub

        ''' <summary>
        ''' The first selected row decides the direction. If it is not skipped, every unskipped
        ''' selected row gets skipped. Otherwise every skipped selected row is unskipped. With
        ''' nothing selected, skip stays False and SkipRemove receives an empty list.
        ''' </summary>
        Public Sub ToggleSelectedFilesSkip()
            Dim indices As New List(Of Integer)
            Dim firstTime As Boolean = True
            Dim skip As Boolean

            For Each s As Integer In SelectedIndices
                Dim index As Integer = backingFileList(s).SourceIndex
                If firstTime Then
                    firstTime = False
                    skip = (Media.PlayManager.GetSkipIndexOf(index) = -1)
                    indices.Add(index)
                    Invalidate(ItemBounds(s))
                Else
                    If skip Then
                        If Media.PlayManager.GetSkipIndexOf(index) = -1 Then
                            indices.Add(index)
                            Invalidate(ItemBounds(s))
                        End If
                    Else
                        If Media.PlayManager.GetSkipIndexOf(index) <> -1 Then
                            indices.Add(index)
                            Invalidate(ItemBounds(s))
                        End If
                    End If
                End If
            Next

            If skip Then
                Media.PlayManager.SkipAdd(indices)
            Else
                Media.PlayManager.SkipRemove(indices)
            End If
        End Sub

        Public Function GetListIndexBySourceIndex(ByVal sourceIndex As Integer) As Integer
            ' In an unfiltered, non-artwork Now Playing list sorted by rank ascending, rows equal
            ' play positions, so the index is returned as is.
            If Settings.ContentLocation.Type = ContentType.NowPlaying AndAlso
             Not Settings.ArtworkOrientedListType AndAlso Not sourceFilesFiltered AndAlso Me.IsRankSortedAscending Then Return sourceIndex

            ' While the backing list is being rebuilt, the list under construction is searched
            ' instead. Returns -1 when no row has the source index.
            Dim indexedFileList = If(Not backingFilesReady, buildFileList, backingFileList)
            If indexedFileList IsNot Nothing Then
                For i As Integer = 0 To indexedFileList.Length - 1
                    If indexedFileList(i).SourceIndex = sourceIndex Then Return i
                Next
            End If
            Return -1   ' called before the backing file list is constructed?
        End Function

        Public Function GetSourceIndexByListIndex(ByVal listIndex As Integer) As Integer
            ' The result counts the rows from 0 to listIndex inclusive that show a file, minus
            ' one. With flags T, F, T, T and listIndex 3 the result is 2. A row without a file
            ' gives the position of the displayed file before it.
            Dim indexedFileList = If(Not backingFilesReady, buildFileList, backingFileList)
            If indexedFileList IsNot Nothing Then
                Dim index As Integer = -1
                For i As Integer = 0 To listIndex
                    If indexedFileList(i).IsFileDisplayed Then index += 1
                Next
                Return index
            Else
                Return -1       ' called before the backing file list is constructed?
            End If
        End Function

        ''' <summary>
        ''' Matches a row with the same Url and the same integer FileTempId. Returns -1 at once if
        ''' the file's own FileTempId does not parse as an integer.
        ''' </summary>
        Private Function GetListIndexByBookmarkId(ByVal [file] As Media.MediaFile) As Integer
            Dim bookmarkId As Integer
            If Integer.TryParse([file](Media.TagCode.FileTempId), bookmarkId) Then
                For i As Integer = 0 To backingFileList.Length - 1
                    Dim rowBookmarkId As Integer
                    If backingFileList(i).File.Url = [file].Url AndAlso Integer.TryParse(backingFileList(i).File(Media.TagCode.FileTempId), rowBookmarkId) AndAlso rowBookmarkId = bookmarkId Then
                        Return i
                    End If
                Next
            End If
            Return -1
        End Function

        Private Function GetListIndexByFileId(ByVal searchFile As Media.MediaFile) As Integer
            Dim searchFileId As Integer = searchFile.FileId
            ' Virtual files must also match on TrackNo. -1 disables that check for ordinary files.
            Dim searchFileTrackNo As Integer = If(searchFile.IsVirtualFile, searchFile.TrackNo, -1)

            For i As Integer = 0 To backingFileList.Length - 1
                Dim ifile As Media.MediaFile = backingFileList(i).File
                If backingFileList(i).IsFileDisplayed AndAlso ifile.FileId = searchFileId Then
                    If searchFileTrackNo = -1 OrElse ifile.TrackNo = searchFileTrackNo Then
                        Return i
                    End If
                End If
            Next

            ' Files inside collapsed consolidated albums are looked up too. The value returned
            ' there is a position in consolidatedAlbums, not a row of backingFileList.
            If Me.Settings.ConsolidateAlbums Then
                For i As Integer = 0 To consolidatedAlbums.Count - 1
                    Dim af As AlbumFiles = consolidatedAlbums(i)
                    If af.IsAlbumNotExpanded Then
                        For Each f As Media.MediaFile In af.Files
                            If f.FileId = searchFileId Then
                                If searchFileTrackNo = -1 OrElse f.TrackNo = searchFileTrackNo Then
                                    Return i
                                End If
                            End If
                        Next
                    End If
                Next
            End If

            Return -1
        End Function

        ' Drag and drop code.

        ' build the drag object.  i.e. what will go where, if we drop it
        Protected Overrides Sub GetDragObject(ByVal rowIndex As Integer, ByVal columnIndex As Integer, ByRef dragObject As Object, ByRef effects As DragDropEffects)

            ' set up the drop effects, i.e. copy or move the files
            effects = DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link
            ' Copy, move and link are all offered. Under 1000 paths a CustomDataObject is built;
            ' larger selections use a plain FileDrop DataObject. OnDoDragDrop picks the matching
            ' drag routine by this type.
            Dim files As String() = Media.FileHelper.GetFilePaths(Me.SelectedFiles, True)

            ' create the drag object
            If files.Length < 1000 Then
                dragObject = New Win32.CustomDataObject(files)
            Else
                ' create a normal data object if the number of tracks is high
                dragObject = New DataObject(DataFormats.FileDrop, files)
            End If

        End Sub

        Protected Overrides Sub OnDragStarting(e As MouseEventArgs)
            ' When in-panel drag is disabled, neither the popup timer nor the base drag runs.
            If Not Me.parent.DisableInPanelDrag Then

                ' if dragging to sidebar is allowed then show popup
                If parent.PopupDragToLeftSidebarEnabled() Then
                    ' A 100 ms timer polls whether the drag has moved far enough to show the left
                    ' sidebar popup.
                    dragStartMousePos = e.Location
                    dragStartTimer = New Timer
                    dragStartTimer.Interval = 100
                    AddHandler dragStartTimer.Tick, AddressOf dragStartTimer_Tick
                    dragStartTimer.Start()
                End If

                Try
                    ' do the drag and dropping
                    MyBase.OnDragStarting(e)

                Finally
                    ' dispose of previous popup drag sidebar objects
                    If dragStartTimer IsNot Nothing Then
                        ' The Finally block disposes the timer however the base drag handling
                        ' ends.
                        dragStartTimer.Dispose()
                        dragStartTimer = Nothing
                    End If

                End Try
            End If
        End Sub

        ' user is starting a drag operation
        Private Sub dragStartTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
            ' show the left sidebar if the drag has been extended horizontally
            If parent.ShowDragToLeftSidebarPopup() Then

                ' stop the timer before opening the sidebar
                dragStartTimer.Dispose()
                ' Clearing the field after disposing keeps the Finally block in OnDragStarting
                ' from disposing the timer again.
                dragStartTimer = Nothing
                MusicBeeMain.ShowSidePanelPopup(True, WindowDock.LeftSidebar)
            End If

        End Sub

        Protected Overrides Sub OnDoDragDrop(ByVal dragObject As Object, ByVal effects As DragDropEffects)

            ' do the drag drop
            If Not TypeOf dragObject Is Win32.CustomDataObject Then
                Me.DoDragDrop(dragObject, effects)
            Else
                Win32.CustomDragDrop.DoDragDrop(Me, DirectCast(dragObject, Win32.CustomDataObject), effects)
            End If

        End Sub

        ' display drag icon
        Protected Overrides Sub OnGiveFeedback(ByVal e As GiveFeedbackEventArgs)
            MyBase.OnGiveFeedback(e)
            Media.FileHelper.GiveFeedback(Me, e)
        End Sub

        ' are we dragging something?
        Protected Overrides Sub OnDragEnter(ByVal e As DragEventArgs)
            MyBase.OnDragEnter(e)
            Win32.CustomDragDrop.OnDragEnter(Me, e.Data, New Point(e.X, e.Y), e.Effect)
        End Sub

        ' something is being dragged over the list
        Protected Overrides Sub OnDragOver(ByVal e As DragEventArgs)
            MyBase.OnDragOver(e)
            Media.FileHelper.OnDragOver(e.Data, New Point(e.X, e.Y), e.Effect)
        End Sub

        ' we were dragging something, but then left
        Protected Overrides Sub OnDragLeave(ByVal e As EventArgs)
            ' The active drop target is cleared before the base and custom leave handlers run.
            Win32.CustomDragDrop.ActiveDropTarget = ContentLocation.Empty
            MyBase.OnDragLeave(e)
            Win32.CustomDragDrop.OnDragLeave()
        End Sub

        ' drag is being carried out
        Protected Overrides Sub OnQueryContinueDrag(ByVal e As QueryContinueDragEventArgs)
            MyBase.OnQueryContinueDrag(e)

            ' check available flag
            If Not Me.parent.EnableDragSidebarPopup Then Exit Sub

            ' While the drag continues over a sidebar hotspot, a hover timer is created once and
            ' then reused. It is given 300 ms for the left side and 600 ms for the right.
            ' Cancelling the drag closes any open side panel popup.
            Select Case e.Action
                Case DragAction.Continue
                    Dim p As Point = MusicBeeApplication.MainWindow.PointToClient(Control.MousePosition)
                    Dim hotSide As Side
                    If MusicBeeMain.IsLeftSideBarHotspot(p) Then
                        hotSide = Side.Left
                    ElseIf MusicBeeMain.IsRightSideBarHotspot(p) Then
                        hotSide = Side.Right
                    Else
                        hotSide = Side.All
                    End If
                    If hotSide <> Side.All Then
                        If sidePanelHoverTimer Is Nothing Then
                            sidePanelHoverTimer = New Timer
                            AddHandler sidePanelHoverTimer.Tick, AddressOf sidePanelHoverTimer_Tick
                        End If
                        sidePanelHoverTimer.Interval = If(hotSide = Side.Left, 300, 600)
                        sidePanelHoverTimer.Start()
                    End If

                Case DragAction.Cancel
                    MusicBeeMain.CloseSidePanelPopup()
            End Select
        End Sub

        Private Sub sidePanelHoverTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
            ' The timer is stopped on its first tick. The pointer is checked again, so nothing
            ' opens if it has left the hotspot by then.
            sidePanelHoverTimer.Stop()
            Dim p As Point = MusicBeeApplication.MainWindow.PointToClient(Control.MousePosition)
            If MusicBeeMain.IsLeftSideBarHotspot(p) Then
                MusicBeeMain.ShowSidePanelPopup(True, WindowDock.LeftSidebar)
            ElseIf MusicBeeMain.IsRightSideBarHotspot(p) Then
                MusicBeeMain.ShowSidePanelPopup(True, WindowDock.RightSidebar)
            End If
        End Sub

    End Class

End Class
