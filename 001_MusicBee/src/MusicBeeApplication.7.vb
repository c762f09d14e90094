' Builds and drives the notification-area icon and its menus: click handling, the tooltip text,
' the tray context menu, and the cascading "quick track" menus that browse the active library by
' artist, album or genre. A left click is held back for the system double-click time so that a
' double click can cancel it, and each click runs a command chosen in GuiSettings. The quick-track
' menus are filled lazily: a top-level item is filled on first opening, a letter bucket holds one
' entry until it opens, and an artist or genre entry holds a single separator until it opens. The
' sorted name arrays built at first opening, and one reused StringBuilder, are shared between
' these handlers.
Imports System.ComponentModel
Imports System.Text

Imports MusicBee.Controls
Imports MusicBee.Media
Imports MusicBee.Settings

Partial Friend Class MusicBeeApplication

#Region "Event handlers"
    Partial Friend Class NotificationTray
#Region "Fields"
#End Region

        ''' <summary>
        ''' Returns 11 items. Index 0 is mute, and indexes 1 to 10 go to a volume of n/10, so n = 3
        ''' gives the label "30%" with the argument 0.3.
        ''' </summary>
        Private Shared Function GetVolumeMenuItems() As CustomToolStripMenuItem()
            Dim items As ToolStripCommandItem() = New ToolStripCommandItem(10) {}
            items(0) = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.VoMu", "Volume Mute"), ApplicationCommand.PlaybackVolumeMute)
            For n As Integer = 1 To 10
                items(n) = New ToolStripCommandItem((n * 10) & "%", ApplicationCommand.PlaybackVolumeGoto, FileAutoSelectMode.None, n / 10.0)
            Next
            Return items
        End Function

#Region "Mouse event handlers"
        ''' <summary>
        ''' Only the left button is handled. The flag is cleared before the timer starts so that a
        ''' double click left over from an earlier gesture cannot suppress this click.
        ''' </summary>
        Private Shared Sub notifyIcon_MouseClick(ByVal sender As Object, _
                                                 ByVal e As MouseEventArgs)
            If e.Button <> MouseButtons.Left Then Return
            doubleClickDetected = False
            ' Start a timer to delay the processing of a single click
            ' so that a double click can be detected first.
            If clickDelayTimer Is Nothing Then
                clickDelayTimer = New Timer
                ' Each left click starts a delay as long as the system double-click time. A double
                ' click arriving within it sets the flag, so the tick skips the single-click action.
                clickDelayTimer.Interval = SystemInformation.DoubleClickTime
                AddHandler clickDelayTimer.Tick, AddressOf clickDelayTimer_Tick
            End If
            clickDelayTimer.Start()
        End Sub

        ''' <summary>
        ''' Runs the double-click command at once. It sets the flag so that the pending single-click
        ''' tick does nothing.
        ''' </summary>
        Private Shared Sub notifyIcon_MouseDoubleClick(ByVal sender As Object, _
                                                       ByVal e As MouseEventArgs)
            If e.Button <> MouseButtons.Left Then Return
            doubleClickDetected = True
            ExecuteNotifyIconClickAction(GuiSettings.TrayDoubleClickAction)
        End Sub

        ''' <summary>
        ''' Stops the one-shot delay timer. It runs the single-click command only if no double click
        ''' arrived during the delay.
        ''' </summary>
        Private Shared Sub clickDelayTimer_Tick(ByVal sender As Object, _
                                                ByVal e As EventArgs)
            clickDelayTimer.Stop()
            If Not doubleClickDetected Then
                ExecuteNotifyIconClickAction(GuiSettings.TraySingleClickAction)
            End If
        End Sub

        ''' <summary>
        ''' Dispatches a tray click command. Any exception is reported rather than thrown back into
        ''' the icon's event.
        ''' </summary>
        Private Shared Sub ExecuteNotifyIconClickAction(ByVal command As ApplicationCommand)
            Try
                Select Case command
                    Case ApplicationCommand.GeneralShowMainPanel
                        RestoreMainWindow()
                    ' With no compact player open, the main window is minimised, or hidden if it
                    ' is already minimised, before the mini player is shown. Otherwise this
                    ' command restores the main window.
                    Case ApplicationCommand.GeneralShowMiniPlayer
                        If CompactPlayer Is Nothing Then
                            If MainWindow.WindowState = FormWindowState.Minimized Then
                                MainWindow.Visible = False
                            Else
                                MainWindow.WindowState = FormWindowState.Minimized
                            End If
                            ShowMiniPlayer(True)
                        Else
                            RestoreMainWindow()
                        End If
                    Case ApplicationCommand.PlaybackPlayPause
                        MusicBeeApplication.Commands.Invoke(command, Nothing, Nothing)
                    Case ApplicationCommand.GeneralSelectVolume
                        If volumeContextMenu Is Nothing Then
                            volumeContextMenu = New CustomContextMenuStrip()
                            volumeContextMenu.Items.AddRange(GetVolumeMenuItems())
                        End If
                        ' The volume menu becomes the icon's context menu. The non-public
                        ' ShowContextMenu is then called by reflection to pop it up the way a
                        ' right click would; Mono's NotifyIcon has none, so there the menu pops up
                        ' at the mouse.
                        notifyIcon.ContextMenuStrip = volumeContextMenu
                        ' Refreshes the check marks on every open, because the menu object is
                        ' cached across opens while the volume changes between them.
                        SetVolumeMenuCheckState(volumeContextMenu.Items)
                        Dim showContextMenu As Reflection.MethodInfo = GetType(NotifyIcon).GetMethod("ShowContextMenu", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                        If showContextMenu IsNot Nothing Then showContextMenu.Invoke(notifyIcon, Nothing) Else volumeContextMenu.Show(Control.MousePosition)
                    Case ApplicationCommand.GeneralShowTrackInfo
                        PlayManager.Notification.ShowNotificationTrayPopup()
                End Select
            Catch ex As Exception
                ErrorHandler.ReportError(ex, Nothing)
            End Try
        End Sub
#End Region

        ''' <summary>
        ''' The text stays within 63 characters, the length that WinForms NotifyIcon.Text accepts.
        ''' "Artist - Title" is used when it fits. Otherwise the title is used, truncated to 63
        ''' characters or, if short enough, prefixed with part of the artist. If the title is empty,
        ''' the combined text is cut at 63 characters.
        ''' </summary>
        Public Shared Sub SetNotifyIconText(ByVal file As MediaFile)
            If file Is Nothing Then
                notifyIcon.Text = "MusicBee"
            Else
                ' check text length
                Dim text As String = file(TagCode.ArtistAndTitle)
                If text.Length > 63 Then
                    ' use title if text is too long
                    If file(TagCode.Title).Length = 0 Then
                        text = text.Substring(0, 63)
                    Else
                        text = file(TagCode.Title)
                        ' A title under 53 characters leaves room for at least 5 artist
                        ' characters. With a 40-character title, 17 artist characters plus "... -
                        ' " (6) plus 40 gives exactly 63.
                        If text.Length > 63 Then
                            text = text.Substring(0, 63)
                        ElseIf text.Length < 53 _
                          AndAlso file.TagHasValue(TagCode.Artist) Then
                            ' if we have enough space then add as much artist as possible
                            text = file(TagCode.Artist).Substring(0, 57 - text.Length) & "... - " & text
                        End If
                    End If
                End If
                notifyIcon.Text = text
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the tray menu's state just before it shows, so labels reflect the current
        ''' window and playback.
        ''' </summary>
        Private Shared Sub notifyContextMenu_Opening(ByVal sender As Object, ByVal e As CancelEventArgs)
            Dim form As System.Windows.Forms.Form = MusicBeeApplication.ActiveWindow

            ' window shown - we will show the hide to tray option
            If form.Visible AndAlso form.WindowState <> FormWindowState.Minimized Then
                restoreMenuItem.Text = Localisation.GetTranslation("Main.menu.MitoTr", "Minimise to Tray")
                restoreMenuItem.Tag = False
                showNowPlayingMenuItem.Visible = False
                ratingMenuItem.Visible = False
            Else
                ' in tray state
                restoreMenuItem.Text = Localisation.GetTranslation("Main.menu.ReMaWi", "Restore Main Window")
                restoreMenuItem.Tag = True
                If (MiniPlayer Is Nothing) Then showNowPlayingMenuItem.Visible = True Else showNowPlayingMenuItem.Visible = False
                ratingMenuItem.Visible = True
            End If
            KeyboardHandler.SetMenuKeys(notifyContextMenu.Items)

            If Player.PlayState = PlayState.Playing Then
                playMenuItem.Text = Localisation.GetTranslation("Main.menu.Pause", "Pause")
            Else
                playMenuItem.Text = Localisation.GetTranslation("Main.menu.Play", "Play")
            End If
            ' With no current media, play, stop and rating are disabled. Previous and next depend
            ' only on whether the now-playing list has entries.
            If Player.CurrentMedia Is Nothing Then
                playMenuItem.Enabled = False
                stopMenuItem.Enabled = False
                ratingMenuItem.Enabled = False
            Else
                playMenuItem.Enabled = True
                stopMenuItem.Enabled = True
                ratingMenuItem.Enabled = True
            End If

            If (PlayManager.NowPlayingListCount = 0) Then
                previousTrackMenuItem.Enabled = False
                nextTrackMenuItem.Enabled = False
                Return
            End If
            previousTrackMenuItem.Enabled = True
            nextTrackMenuItem.Enabled = True
        End Sub

        'media menu
        ''' <summary>
        ''' Clearing the flags and items makes each quick-track menu rebuild from the library the
        ''' next time it opens.
        ''' </summary>
        Private Shared Sub ResetQuickTrack()
            ' Only the artist reset clears the shared quickTrackArtists array, which the artist
            ' letter handlers read when they open.
            If Not isQuickTracksByArtistInitialised Then
                'do not reset
            Else
                isQuickTracksByArtistInitialised = False
                quickTrackArtists = Nothing
                quickTrackByArtistMenuItem.DropDownItems.Clear()
            End If
            If Not isQuickTracksByAlbumInitialised Then
                'do not reset
            Else
                isQuickTracksByAlbumInitialised = False
                quickTrackByAlbumMenuItem.DropDownItems.Clear()
            End If
            If Not isQuickTracksByGenreInitialised Then
                'do not reset
            Else
                isQuickTracksByGenreInitialised = False
                quickTrackByGenreMenuItem.DropDownItems.Clear()
            End If
        End Sub

        ''' <summary>
        ''' Builds a fresh stand-alone quick-track menu for the chosen type on each call. It shows
        ''' the menu at one third of the main window's width and two thirds of its height, so a
        ''' 900x600 window gives the point (300, 400).
        ''' </summary>
        Public Shared Sub OpenQuickTrackMenu(ByVal menuType As QuickTrackMenuType)
            quickTrackMenu = New CustomContextMenuStrip()
            AddHandler quickTrackMenu.Closed, AddressOf quickTrackMenu_Closed
            quickTrackMenu.SuspendLayout()
            Try
                Select Case menuType
                    Case QuickTrackMenuType.Artist
                        InitialiseQuickTrackByArtist(quickTrackMenu.Items)
                    Case QuickTrackMenuType.Album
                        InitialiseQuickTrackByAlbum(quickTrackMenu.Items, 94)
                    Case QuickTrackMenuType.Genre
                        InitialiseQuickTrackByGenre(quickTrackMenu.Items)
                End Select
            Finally
                quickTrackMenu.ResumeLayout()
            End Try
            quickTrackMenu.Show(MainWindow, New Point(MainWindow.Width \ 3, (MainWindow.Height * 2) \ 3))
        End Sub

        ''' <summary>
        ''' Unhooks the handler and drops the reference so that the next open builds a new menu.
        ''' </summary>
        Private Shared Sub quickTrackMenu_Closed(ByVal sender As Object, ByVal e As ToolStripDropDownClosedEventArgs)
            RemoveHandler quickTrackMenu.Closed, AddressOf quickTrackMenu_Closed
            quickTrackMenu = Nothing
        End Sub

        ''' <summary>
        ''' Opens a submenu on hover without a click. It returns early if the submenu is already
        ''' visible, to avoid reopening it.
        ''' </summary>
        Private Shared Sub quickTrackMenuItem_MouseHover(ByVal sender As Object, ByVal e As EventArgs)
            Dim item As CustomToolStripMenuItem = DirectCast(sender, CustomToolStripMenuItem)
            Dim dropDown As ToolStripDropDown = item.DropDown
            If dropDown.Visible Then Return
            item.ShowDropDown()
        End Sub

        ' quick track by artist
        Private Shared Sub quickTrackByArtistMenuItem_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs)
            If isQuickTracksByArtistInitialised Then Return
            isQuickTracksByArtistInitialised = True
            quickTrackByArtistMenuItem.DropDown.SuspendLayout()
            Try
                InitialiseQuickTrackByArtist(quickTrackByArtistMenuItem.DropDownItems)
            Finally
                quickTrackByArtistMenuItem.DropDown.ResumeLayout()
            End Try
            quickTrackByArtistMenuItem.DropDownDirection = ToolStripDropDownDirection.Left
        End Sub

        ''' <summary>
        ''' Gathers every ArtistPeople value with roles stripped from the active library, removing
        ''' duplicates without regard to case, and sorts the result into the shared
        ''' quickTrackArtists array. It then adds one letter item for each run of names with the
        ''' same bucket character. The letter item is seeded with only the first artist of its run,
        ''' and the rest are added when it opens.
        ''' </summary>
        Private Shared Sub InitialiseQuickTrackByArtist(ByVal items As ToolStripItemCollection)
            Dim tracks As List(Of MediaFile) = Library.GetMusicFiles(MusicBeeMain.GetActiveLibraryFilter(), True)
            Dim distinctArtists As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For n As Integer = 0 To tracks.Count - 1
                ' quickTrackArtists serves here only as a temporary per-track array. Its final
                ' value is set after the loop.
                quickTrackArtists = tracks(n).GetTagValuesWithRoleStripped(TagCode.ArtistPeople)
                For o As Integer = 0 To quickTrackArtists.Length - 1
                    distinctArtists.Add(quickTrackArtists(o))
                Next
            Next
            tracks = Nothing
            quickTrackArtists = New String(distinctArtists.Count - 1) {}
            distinctArtists.CopyTo(quickTrackArtists, 0)
            Array.Sort(quickTrackArtists, New QuickTrackBucketSorter(True))
            items.Clear()
            ' Starts at char 0 so that the first artist always opens a new bucket.
            Dim lastBucketChar As Char = ChrW(0)
            For n As Integer = 0 To quickTrackArtists.Length - 1
                Dim bucketChar As Char = StringHelper.GetCharBucket(MediaFileComparer.GetComparableArtistName(quickTrackArtists(n)))
                If bucketChar <> lastBucketChar Then
                    lastBucketChar = bucketChar
                    Dim letterMenuItem As New CustomToolStripMenuItem(CStr(lastBucketChar))
                    letterMenuItem.DropDownDirection = ToolStripDropDownDirection.Left
                    letterMenuItem.DropDownItems.Add(CreateArtistMenuItem(quickTrackArtists(n)))
                    AddHandler letterMenuItem.MouseHover, AddressOf quickTrackMenuItem_MouseHover
                    AddHandler letterMenuItem.DropDownOpening, AddressOf quickTrackByArtistLetterMenuItem_DropDownOpening
                    items.Add(letterMenuItem)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Names longer than 30 characters show as 27 characters plus "...", so no label exceeds
        ''' 30. An ampersand is doubled so that it displays instead of acting as a mnemonic marker.
        ''' The full name stays in Tag for the later query.
        ''' </summary>
        Private Shared Function CreateArtistMenuItem(ByVal artistName As String) As CustomToolStripMenuItem
            Dim item As CustomToolStripMenuItem
            If artistName.Length <= 30 Then
                item = New CustomToolStripMenuItem(artistName.Replace("&", "&&"))
            Else
                ' display maximum 27 artist characters
                item = New CustomToolStripMenuItem(artistName.Substring(0, 27).Replace("&", "&&") & "...")
            End If
            item.ShowShortcutKeys = False
            item.Tag = artistName
            item.DropDownDirection = ToolStripDropDownDirection.Right
            'placeholder for the cascading menu item
            item.DropDownItems.Add(New ToolStripSeparator())
            ' The lone separator makes the item show a submenu arrow and raise DropDownOpening.
            ' The opening handler treats exactly one separator as "not yet filled".
            AddHandler item.DropDownOpening, AddressOf quickTrackByArtistItemMenuItem_DropDownOpening
            AddHandler item.MouseHover, AddressOf quickTrackMenuItem_MouseHover
            Return item
        End Function

        ''' <summary>
        ''' Fills a letter bucket on its first opening. It scans the sorted artists for the run
        ''' whose bucket matches the letter. It skips the first match because that artist was added
        ''' when the bucket was created, and it stops at the first mismatch after the run.
        ''' </summary>
        Private Shared Sub quickTrackByArtistLetterMenuItem_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs)
            Dim item As CustomToolStripMenuItem = DirectCast(sender, CustomToolStripMenuItem)
            item.DropDown.SuspendLayout()
            Try
                Dim bucketChar As Char = item.Text.Chars(0)
                Dim bucketFound As Boolean
                For n As Integer = 0 To quickTrackArtists.Length - 1
                    If StringHelper.GetCharBucket(MediaFileComparer.GetComparableArtistName(quickTrackArtists(n))) = bucketChar Then
                        If Not bucketFound Then
                            bucketFound = True
                        Else
                            item.DropDownItems.Add(CreateArtistMenuItem(quickTrackArtists(n)))
                        End If
                    ElseIf bucketFound Then
                        Exit For
                    End If
                Next
            Catch 'ignore errors
            Finally
                item.DropDown.ResumeLayout()
            End Try
            ' Removing the handler makes the fill happen once. Reopening the menu does not add the
            ' artists twice.
            RemoveHandler item.DropDownOpening, AddressOf quickTrackByArtistLetterMenuItem_DropDownOpening
        End Sub

        ''' <summary>
        ''' Replaces the placeholder separator with one entry per matching track, labelled "Title
        ''' (Album)" with each part cut to 30 characters, and sorted by SortAlbumArtist. Each
        ''' entry's Tag is the FileId, and a click plays that track. Clicking the artist item itself
        ''' plays all of them. An exception stops the fill and leaves whatever entries were already
        ''' added.
        ''' </summary>
        Private Shared Sub quickTrackByArtistItemMenuItem_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs)
            'ensure the cascading menu items are initialised only once
            Dim item As CustomToolStripMenuItem = DirectCast(sender, CustomToolStripMenuItem)
            If Not (item.DropDownItems.Count = 1 AndAlso TypeOf (item.DropDownItems(0)) Is ToolStripSeparator) Then Return
            Dim artistTracks As List(Of MediaFile)
            ' Artist items built under a genre item carry album artist values, so they
            ' are matched on AlbumArtist. All other artist items are matched on ArtistPeople.
            If TypeOf item.OwnerItem.Tag Is String Then
                artistTracks = FileManager.GetFiles(New Query(New QueryCondition(TagCode.AlbumArtist, CStr(item.Tag))), _
                                                    Library.GetMusicFiles(MusicBeeMain.GetActiveLibraryFilter(), True))
            Else
                artistTracks = FileManager.GetFiles(New Query(New QueryCondition(TagCode.ArtistPeople, CStr(item.Tag))), _
                                                    Library.GetMusicFiles(MusicBeeMain.GetActiveLibraryFilter(), True))
            End If
            artistTracks.Sort(New MediaFileComparer(TagCode.SortAlbumArtist, SortOrder.Ascending))
            item.DropDown.SuspendLayout()
            Try
                AddHandler item.Click, AddressOf quickTrackByArtistItemMenuItem_Click
                item.DropDownItems.Clear()
                For Each file As MediaFile In artistTracks
                    ' quickTrackValue is a shared builder, so it is emptied before each label is
                    ' built.
                    quickTrackValue.Length = 0
                    If file(TagCode.Title).Length <= 30 Then
                        quickTrackValue.Append(file(TagCode.Title))
                    Else
                        quickTrackValue.Append(file(TagCode.Title).Substring(0, 27))
                        quickTrackValue.Append("...")
                    End If
                    quickTrackValue.Append(" (")
                    If Not file.AlbumHasValue Then
                        quickTrackValue.Append(Localisation.GetTranslation("Main.msg.UnAl", "Unknown Album"))
                    ElseIf file(TagCode.Album).Length <= 30 Then
                        quickTrackValue.Append(file(TagCode.Album))
                    Else
                        quickTrackValue.Append(file(TagCode.Album).Substring(0, 27))
                        quickTrackValue.Append("...")
                    End If
                    quickTrackValue.Append(")"c)
                    quickTrackValue.Replace("&", "&&")
                    Dim submenuItem As New CustomToolStripMenuItem(quickTrackValue.ToString())
                    submenuItem.ShowShortcutKeys = False
                    submenuItem.Tag = file.FileId
                    AddHandler submenuItem.Click, AddressOf quickTrackByArtistTrackItemMenuItem_Click
                    item.DropDownItems.Add(submenuItem)
                Next
            Catch 'do nothing
            Finally
                item.DropDown.ResumeLayout()
            End Try
        End Sub

        ''' <summary>
        ''' Plays every track listed under the artist item, looking each one up again by the FileId
        ''' in its Tag. Ids that no longer resolve are skipped. The tray context menu is then hidden
        ''' because the click did not come from a drop-down that closes on its own.
        ''' </summary>
        Private Shared Sub quickTrackByArtistItemMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
            Dim item As CustomToolStripMenuItem = DirectCast(sender, CustomToolStripMenuItem)
            Dim files As New List(Of MediaFile)
            For Each mi As CustomToolStripMenuItem In item.DropDownItems
                Dim file As MediaFile = FileManager.GetFile(CInt(mi.Tag))
                If Not file Is Nothing Then files.Add(file)
            Next
            PlayManager.PlayFiles(files, New ContentLocation(ContentType.Music))
            If notifyIcon.ContextMenuStrip IsNot Nothing Then notifyIcon.ContextMenuStrip.Visible = False
        End Sub

        ''' <summary>
        ''' Plays only the clicked track. Nothing happens if its id no longer resolves to a file.
        ''' </summary>
        Private Shared Sub quickTrackByArtistTrackItemMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
            Dim file As MediaFile = FileManager.GetFile(CInt(DirectCast(sender, CustomToolStripMenuItem).Tag))
            If file Is Nothing Then Return
            PlayManager.PlayFiles(New MediaFile() {file}, New ContentLocation(ContentType.Music))
        End Sub

        ' quick track by album
        Private Shared Sub quickTrackByAlbumMenuItem_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs)
            If isQuickTracksByAlbumInitialised Then Return
            isQuickTracksByAlbumInitialised = True
            quickTrackByAlbumMenuItem.DropDown.SuspendLayout()
            Try
                InitialiseQuickTrackByAlbum(quickTrackByAlbumMenuItem.DropDownItems, 94)
            Finally
                quickTrackByAlbumMenuItem.DropDown.ResumeLayout()
            End Try
            quickTrackByAlbumMenuItem.DropDownDirection = ToolStripDropDownDirection.Left
        End Sub

        ''' <summary>
        ''' Each track becomes one string of three fields separated by char 0: the comparable album
        ''' name, the album, and the album artist. Placing the comparable name first makes the sort
        ''' and the bucket letter follow it. Equal strings that end up adjacent after sorting are
        ''' merged, ignoring case, so each album and album-artist pair appears once. The result goes
        ''' to the shared quickTrackAlbumAndArtists array, and its letter items are built in the
        ''' same way as the artist letters.
        ''' </summary>
        Private Shared Sub InitialiseQuickTrackByAlbum(ByVal items As ToolStripItemCollection, ByVal width As Integer)
            Dim tracks As List(Of MediaFile) = Library.GetMusicFiles(MusicBeeMain.GetActiveLibraryFilter(), True)
            Dim distinctAlbums(tracks.Count - 1) As String
            For n As Integer = 0 To tracks.Count - 1
                With tracks(n)
                    quickTrackValue.Length = 0
                    quickTrackValue.Append(MediaFileComparer.GetComparableAlbumName(.Tags(TagCode.Album)))
                    quickTrackValue.Append(ChrW(0))
                    quickTrackValue.Append(.Tags(TagCode.Album))
                    quickTrackValue.Append(ChrW(0))
                    quickTrackValue.Append(.Tags(TagCode.AlbumArtist))
                    distinctAlbums(n) = quickTrackValue.ToString()
                End With
            Next
            tracks = Nothing
            Array.Sort(distinctAlbums, New QuickTrackBucketSorter(False))

            'remove duplicates
            Dim albumsAndArtists As New List(Of String)
            ' Starts as Nothing, so the first entry is always kept.
            Dim lastAlbumAndArtist As String = Nothing
            For n As Integer = 0 To distinctAlbums.Length - 1
                If String.Compare(distinctAlbums(n), lastAlbumAndArtist, StringComparison.CurrentCultureIgnoreCase) <> 0 Then
                    lastAlbumAndArtist = distinctAlbums(n)
                    albumsAndArtists.Add(lastAlbumAndArtist)
                End If
            Next
            distinctAlbums = Nothing
            quickTrackAlbumAndArtists = albumsAndArtists.ToArray()
            albumsAndArtists = Nothing

            items.Clear()
            Dim lastBucketChar As Char = ChrW(0)
            For n As Integer = 0 To quickTrackAlbumAndArtists.Length - 1
                Dim bucketChar As Char = StringHelper.GetCharBucket(quickTrackAlbumAndArtists(n))
                If bucketChar <> lastBucketChar Then
                    lastBucketChar = bucketChar
                    Dim letterMenuItem As New CustomToolStripMenuItem(CStr(lastBucketChar))
                    letterMenuItem.DropDownDirection = ToolStripDropDownDirection.Left
                    letterMenuItem.DropDownItems.Add(CreateAlbumMenuItem(quickTrackAlbumAndArtists(n)))
                    AddHandler letterMenuItem.MouseHover, AddressOf quickTrackMenuItem_MouseHover
                    AddHandler letterMenuItem.DropDownOpening, AddressOf quickTrackByAlbumLetterMenuItem_DropDownOpening
                    items.Add(letterMenuItem)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Splits the stored key back into its three fields. Index 1 is the album and index 2 is
        ''' the album artist. Empty values show as the localised "Unknown" text, and long ones are
        ''' cut to 27 characters plus "...". The whole key is kept in Tag so that a click can
        ''' rebuild the query.
        ''' </summary>
        Private Shared Function CreateAlbumMenuItem(ByVal albumAndArtistName As String) As CustomToolStripMenuItem
            Dim item As New CustomToolStripMenuItem
            Dim albumAndArtist() As String = albumAndArtistName.Split(ChrW(0))
            quickTrackValue.Length = 0
            If albumAndArtist(1).Length = 0 Then
                quickTrackValue.Append(Localisation.GetTranslation("Main.msg.UnAl", "Unknown Album"))
            ElseIf albumAndArtist(1).Length <= 30 Then
                quickTrackValue.Append(albumAndArtist(1))
            Else
                quickTrackValue.Append(albumAndArtist(1).Substring(0, 27))
                quickTrackValue.Append("...")
            End If
            quickTrackValue.Append(" (")
            If albumAndArtist(2).Length = 0 Then
                quickTrackValue.Append(Localisation.GetTranslation("Main.msg.UnAr", "Unknown Artist"))
            ElseIf albumAndArtist(2).Length <= 30 Then
                quickTrackValue.Append(albumAndArtist(2))
            Else
                quickTrackValue.Append(albumAndArtist(2).Substring(0, 27))
                quickTrackValue.Append("...")
            End If
            quickTrackValue.Append(")"c)
            quickTrackValue.Replace("&", "&&")
            item.Text = quickTrackValue.ToString()
            item.ShowShortcutKeys = False
            item.Tag = albumAndArtistName
            AddHandler item.Click, AddressOf quickTrackByAlbumItemMenuItem_Click
            Return item
        End Function

        ''' <summary>
        ''' Album counterpart of the artist letter fill. It skips the first match because that album
        ''' was seeded when the letter item was built, stops at the end of the run, and unhooks
        ''' itself after the first opening.
        ''' </summary>
        Private Shared Sub quickTrackByAlbumLetterMenuItem_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs)
            Dim item As CustomToolStripMenuItem = DirectCast(sender, CustomToolStripMenuItem)
            item.DropDown.SuspendLayout()
            Try
                Dim bucketChar As Char = item.Text.Chars(0)
                Dim bucketFound As Boolean
                For n As Integer = 0 To quickTrackAlbumAndArtists.Length - 1
                    If StringHelper.GetCharBucket(quickTrackAlbumAndArtists(n)) = bucketChar Then
                        If Not bucketFound Then
                            bucketFound = True
                        Else
                            item.DropDownItems.Add(CreateAlbumMenuItem(quickTrackAlbumAndArtists(n)))
                        End If
                    ElseIf bucketFound Then
                        Exit For
                    End If
                Next
            Catch 'ignore errors
            Finally
                item.DropDown.ResumeLayout()
            End Try
            RemoveHandler item.DropDownOpening, AddressOf quickTrackByAlbumLetterMenuItem_DropDownOpening
        End Sub

        ''' <summary>
        ''' Plays the tracks whose Album and AlbumArtist both match the stored key's fields, taken
        ''' from the active library.
        ''' </summary>
        Private Shared Sub quickTrackByAlbumItemMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
            Dim albumAndArtist() As String = CStr(DirectCast(sender, CustomToolStripMenuItem).Tag).Split(ChrW(0))
            Dim tracksFromAlbum As List(Of MediaFile) = FileManager.GetFiles(New Query(New QueryCondition() { _
              New QueryCondition(TagCode.Album, albumAndArtist(1)), _
              New QueryCondition(TagCode.AlbumArtist, albumAndArtist(2))}), _
              Library.GetMusicFiles(MusicBeeMain.GetActiveLibraryFilter(), True))
            PlayManager.PlayFiles(tracksFromAlbum, New ContentLocation(ContentType.Music))
        End Sub

        ' quick track by genre
        Private Shared Sub quickTrackByGenreMenuItem_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs)
            If isQuickTracksByGenreInitialised Then Return
            isQuickTracksByGenreInitialised = True
            quickTrackByGenreMenuItem.DropDownDirection = ToolStripDropDownDirection.Left
            quickTrackByGenreMenuItem.DropDown.SuspendLayout()
            Try
                InitialiseQuickTrackByGenre(quickTrackByGenreMenuItem.DropDownItems)
            Finally
                quickTrackByGenreMenuItem.DropDown.ResumeLayout()
            End Try
        End Sub

        ''' <summary>
        ''' Makes one item per distinct genre. Each item holds a separator placeholder, so its album
        ''' artists are loaded only when it opens.
        ''' </summary>
        Private Shared Sub InitialiseQuickTrackByGenre(ByVal items As ToolStripItemCollection)
            items.Clear()
            Dim allGenres() As String = FileManager.GetDistinctValues(TagCode.Genre, MediaCategory.None)
            For n As Integer = 0 To allGenres.Length - 1
                Dim genre As String = allGenres(n)
                Dim item As New CustomToolStripMenuItem(genre.Replace("&", "&&"))
                item.ShowShortcutKeys = False
                item.Tag = genre
                item.DropDownItems.Add(New ToolStripSeparator())
                AddHandler item.DropDownOpening, AddressOf quickTrackByGenreItemMenuItem_DropDownOpening
                AddHandler item.MouseHover, AddressOf quickTrackMenuItem_MouseHover
                items.Add(item)
            Next
        End Sub

        Private Shared Sub quickTrackByGenreItemMenuItem_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs)
            Dim item As CustomToolStripMenuItem = DirectCast(sender, CustomToolStripMenuItem)
            If Not (item.DropDownItems.Count = 1 AndAlso TypeOf (item.DropDownItems(0)) Is ToolStripSeparator) Then Return

            ' The label's doubled ampersands are turned back into single ones to recover the genre
            ' value for the query.
            Dim genre As String = item.Text
            Dim genreTracks As List(Of MediaFile) = FileManager.GetFiles(New Query( _
                                                                         New QueryCondition(TagCode.Genre, genre.Replace("&&", "&"))), _
                                                                         Library.GetMusicFiles(MusicBeeMain.GetActiveLibraryFilter(), True))
            ' The two arrays are filled in step with each other. The comparable artist names are
            ' passed to Parallel.Sort first, and the raw AlbumArtist values second.
            Dim distinctArtists(genreTracks.Count - 1) As String
            Dim distinctArtistsOrder(genreTracks.Count - 1) As String
            For n As Integer = 0 To genreTracks.Count - 1
                distinctArtistsOrder(n) = genreTracks(n)(TagCode.AlbumArtist)
                distinctArtists(n) = MediaFileComparer.GetComparableArtistName(distinctArtistsOrder(n))
            Next
            genreTracks = Nothing
            Parallel.Sort(distinctArtists, distinctArtistsOrder, StringComparer.OrdinalIgnoreCase)

            item.DropDown.SuspendLayout()
            Try
                item.DropDownItems.Clear()
                item.DropDownDirection = ToolStripDropDownDirection.Right
                Dim lastArtist As String = ""
                ' Adds an entry only when a value differs, ignoring case, from the one before.
                ' Repeated artists therefore collapse only where they sit next to each other after
                ' the sort.
                For n As Integer = 0 To distinctArtistsOrder.Length - 1
                    If String.Compare(distinctArtistsOrder(n), lastArtist, StringComparison.OrdinalIgnoreCase) <> 0 Then
                        lastArtist = distinctArtistsOrder(n)
                        Dim subitem As CustomToolStripMenuItem
                        If lastArtist.Length <= 30 Then
                            subitem = New CustomToolStripMenuItem(lastArtist.Replace("&", "&&"))
                        Else
                            ' display maximum 27 artist characters
                            subitem = New CustomToolStripMenuItem(lastArtist.Substring(0, 27).Replace("&", "&&") & "...")
                        End If
                        subitem.ShowShortcutKeys = False
                        subitem.Tag = lastArtist
                        subitem.DropDownDirection = ToolStripDropDownDirection.Left
                        'placeholder for the cascading menu item
                        subitem.DropDownItems.Add(New ToolStripSeparator())
                        ' Reuses the artist track handler. Because this item's owner has a string
                        ' Tag (the genre), that handler matches on AlbumArtist.
                        AddHandler subitem.DropDownOpening, AddressOf quickTrackByArtistItemMenuItem_DropDownOpening
                        item.DropDownItems.Add(subitem)
                    End If
                Next
            Catch 'do nothing
            Finally
                item.DropDown.ResumeLayout()
            End Try
        End Sub

        ''' <summary>
        ''' Acts on the Tag set by notifyContextMenu_Opening: True restores the main window.
        ''' Otherwise the active window is minimised and then hidden, so that only the tray icon is
        ''' left.
        ''' </summary>
        Private Shared Sub restoreMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
            If CBool(DirectCast(sender, CustomToolStripMenuItem).Tag) Then
                RestoreMainWindow()
            Else
                ActiveWindow.WindowState = FormWindowState.Minimized
                ActiveWindow.Visible = False
            End If
        End Sub

    End Class
#End Region

End Class
