' Owns the single tray icon and decides which context menu is attached to it. The shared
' constructor creates the icon, sets its text and DPI-dependent image, and attaches three mouse
' handlers. ShowNotifyIcon toggles visibility and swaps in a fresh icon with the same handlers
' whenever a visible icon is hidden. On a mouse press, notifyIcon_MouseDown attaches either the
' volume menu (left button, when the single-click action is volume selection) or the full tray
' menu (other buttons). Each menu is built once on first use and kept in shared fields, and
' Dispose releases whichever icon is current.
Imports System.Reflection
Imports System.Text
Imports MusicBee.Controls
Imports MusicBee.Media

Partial Friend Class MusicBeeApplication

    Partial Friend Class NotificationTray
        ''' <summary>
        ''' ShowNotifyIcon replaces this object each time a visible icon is hidden, so code must
        ''' reach the icon through this field rather than a kept reference.
        ''' </summary>
        Private Shared notifyIcon As New NotifyIcon
        Private Shared doubleClickDetected As Boolean
        Private Shared clickDelayTimer As Timer = Nothing

        ''' <summary>
        ''' Stays Nothing until the first non-left press builds it, after which it is reused.
        ''' </summary>
        Private Shared notifyContextMenu As CustomContextMenuStrip = Nothing
        Private Shared restoreMenuItem As CustomToolStripMenuItem
        Private Shared showNowPlayingMenuItem As CustomToolStripMenuItem
        Private Shared showTrackInfoMenuItem As CustomToolStripMenuItem
        Private Shared quickTrackMenuItem As CustomToolStripMenuItem
        Private Shared quickTrackByArtistMenuItem As CustomToolStripMenuItem
        Private Shared quickTrackByAlbumMenuItem As CustomToolStripMenuItem
        Private Shared quickTrackByGenreMenuItem As CustomToolStripMenuItem
        Private Shared ratingMenuItem As RatingMenuItem
        Private Shared previousTrackMenuItem As CustomToolStripMenuItem
        Private Shared playMenuItem As CustomToolStripMenuItem
        Private Shared stopMenuItem As CustomToolStripMenuItem
        Private Shared nextTrackMenuItem As CustomToolStripMenuItem
        Private Shared exitMenuItem As CustomToolStripMenuItem

        ''' <summary>
        ''' Built on the first left press when volume selection is the single-click action.
        ''' </summary>
        Private Shared volumeContextMenu As CustomContextMenuStrip = Nothing
        Private Shared volumeMenuItem As CustomToolStripMenuItem

        Private Shared quickTrackValue As New StringBuilder(512)
        Private Shared quickTrackMenu As CustomContextMenuStrip

        Private Shared playingTracksWindow As PlayingTracksPopupWindow

        ''' <summary>
        ''' These handlers must match the ones ShowNotifyIcon attaches to its replacement icon, or
        ''' clicks would stop working after the icon is hidden and shown again.
        ''' </summary>
        Shared Sub New()
            notifyIcon.Text = "MusicBee"
            SetIcon()

            AddHandler notifyIcon.MouseDown, AddressOf notifyIcon_MouseDown
            AddHandler notifyIcon.MouseClick, AddressOf notifyIcon_MouseClick
            AddHandler notifyIcon.MouseDoubleClick, AddressOf notifyIcon_MouseDoubleClick
        End Sub

        Public Shared Sub Dispose()
            notifyIcon.Dispose()
        End Sub

        Public Shared Sub SetIcon()
            ' The small icon is used only at a DPI scale of exactly 1.0; any other scale takes the
            ' large one.
            notifyIcon.Icon = If(Display.DpiScale = 1.0F, ImageGallery.ApplicationIconSmall, ImageGallery.ApplicationIconLarge)
        End Sub

        ''' <summary>
        ''' Hiding a visible icon replaces it. Showing it, or hiding an icon that is already hidden,
        ''' only sets Visible.
        ''' </summary>
        Public Shared Sub ShowNotifyIcon(ByVal show As Boolean)
            If Not show AndAlso notifyIcon.Visible Then
                ' Mono hides an icon by unmapping its window, which the tray keeps (an empty box, or
                ' nothing to click once shown again), and its Dispose leaves that window: both are
                ' disposed, and a new icon with the same text, icon and menu waits to be shown.
                Dim lastIcon As NotifyIcon = notifyIcon
                ' The context menu is carried over, so the replacement keeps whichever menu was
                ' attached.
                notifyIcon = New NotifyIcon With {.Text = lastIcon.Text, .Icon = lastIcon.Icon, .ContextMenuStrip = lastIcon.ContextMenuStrip}
                AddHandler notifyIcon.MouseDown, AddressOf notifyIcon_MouseDown
                AddHandler notifyIcon.MouseClick, AddressOf notifyIcon_MouseClick
                AddHandler notifyIcon.MouseDoubleClick, AddressOf notifyIcon_MouseDoubleClick
                lastIcon.Dispose()
                ' The icon's non-public window field is read by reflection and disposed as a
                ' Control. Where no such field exists, the null-conditional operators make this
                ' line do nothing.
                TryCast(GetType(NotifyIcon).GetField("window", BindingFlags.Instance Or BindingFlags.NonPublic)?.GetValue(lastIcon), Control)?.Dispose()
            End If
            notifyIcon.Visible = show
        End Sub

        Private Shared Sub notifyIcon_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
            ' A left press swaps in the volume menu only when volume selection is the single-click
            ' action; otherwise this handler changes nothing for the left button.
            If e.Button = MouseButtons.Left Then
                If Settings.GuiSettings.TraySingleClickAction = ApplicationCommand.GeneralSelectVolume Then
                    If volumeContextMenu Is Nothing Then
                        volumeContextMenu = New CustomContextMenuStrip
                        volumeContextMenu.Items.AddRange(GetVolumeMenuItems)
                    End If

                    notifyIcon.ContextMenuStrip = volumeContextMenu
                End If
            Else
                If notifyContextMenu Is Nothing Then
                    ' Reset with the menu, so a newly built menu starts with an empty quick-track
                    ' buffer.
                    quickTrackValue = New StringBuilder(512)

                    notifyContextMenu = New CustomContextMenuStrip
                    notifyContextMenu.IsSystemTray = True
                    ' Layout stays suspended while the items are created and added, and resumes
                    ' once the full list is in place.
                    notifyContextMenu.SuspendLayout()

                    restoreMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.ReMaWi", "Restore Main Window"), AddressOf restoreMenuItem_Click)
                    showNowPlayingMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.NoPlLi", "Now Playing List"))
                    showTrackInfoMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.TrIn", "Track Information"), ApplicationCommand.GeneralShowTrackInfo, False, Nothing)
                    quickTrackMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.QuTr", "Quick Track"))

                    quickTrackByArtistMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.byAr", "by Artist"))
                    ' A placeholder separator gives each quick-track submenu a drop-down to open,
                    ' so DropDownOpening can fire on it.
                    quickTrackByArtistMenuItem.DropDownItems.Add(New ToolStripSeparator)
                    quickTrackByAlbumMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.byAl", "by Album"))
                    quickTrackByAlbumMenuItem.DropDownItems.Add(New ToolStripSeparator)
                    quickTrackByGenreMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.byGe", "by Genre"))
                    quickTrackByGenreMenuItem.DropDownItems.Add(New ToolStripSeparator)

                    quickTrackMenuItem.DropDownItems.AddRange({quickTrackByArtistMenuItem, quickTrackByAlbumMenuItem, quickTrackByGenreMenuItem})

                    ratingMenuItem = New RatingMenuItem(False, TagCode.Rating)
                    previousTrackMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.PrTr", "Previous Track"), ApplicationCommand.PlaybackPreviousTrack)
                    playMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.Play", "Play"), ApplicationCommand.PlaybackPlayPause)
                    stopMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.Stop", "Stop"), ApplicationCommand.PlaybackStop)
                    nextTrackMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.NeTr", "Next Track"), ApplicationCommand.PlaybackNextTrack)

                    volumeMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.Volume", "Volume"))
                    volumeMenuItem.DropDownItems.AddRange(GetVolumeMenuItems)

                    exitMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.ClAp", "Close Application"), ApplicationCommand.GeneralExitApplication)

                    ratingMenuItem = New RatingMenuItem(False, TagCode.Rating)
                    ' Top-level order: restore, now-playing and track info, quick track and
                    ' rating, the four playback commands, volume, then exit, with separators
                    ' between the groups.
                    notifyContextMenu.Items.AddRange({restoreMenuItem,
                                                            New ToolStripSeparator,
                                                            showNowPlayingMenuItem,
                                                            showTrackInfoMenuItem,
                                                            New ToolStripSeparator,
                                                            quickTrackMenuItem,
                                                            ratingMenuItem,
                                                            New ToolStripSeparator,
                                                            previousTrackMenuItem,
                                                            playMenuItem,
                                                            stopMenuItem,
                                                            nextTrackMenuItem,
                                                            New ToolStripSeparator,
                                                            volumeMenuItem,
                                                            New ToolStripSeparator,
                                                            exitMenuItem})
                    notifyContextMenu.ResumeLayout()

                    ' Handlers are attached only on this first build, because the menu is kept and
                    ' reused afterwards.
                    AddHandler notifyContextMenu.Opening, AddressOf notifyContextMenu_Opening
                    AddHandler showNowPlayingMenuItem.Click, AddressOf nowPlayingMenuItem_Click
                    AddHandler quickTrackByArtistMenuItem.MouseHover, AddressOf quickTrackMenuItem_MouseHover
                    AddHandler quickTrackByAlbumMenuItem.MouseHover, AddressOf quickTrackMenuItem_MouseHover
                    AddHandler quickTrackByGenreMenuItem.MouseHover, AddressOf quickTrackMenuItem_MouseHover
                    AddHandler quickTrackByArtistMenuItem.DropDownOpening, AddressOf quickTrackByArtistMenuItem_DropDownOpening
                    AddHandler quickTrackByAlbumMenuItem.DropDownOpening, AddressOf quickTrackByAlbumMenuItem_DropDownOpening
                    AddHandler quickTrackByGenreMenuItem.DropDownOpening, AddressOf quickTrackByGenreMenuItem_DropDownOpening
                    AddHandler ratingMenuItem.DropDownOpening, AddressOf ratingMenuItem_DropDownOpening
                    AddHandler volumeMenuItem.DropDownOpening, AddressOf volumeMenuItem_DropDownOpening

                    notifyIcon.ContextMenuStrip = notifyContextMenu
                    ' Opens the new menu at once by calling NotifyIcon's non-public
                    ' ShowContextMenu through reflection. Mono's NotifyIcon has no such member: it
                    ' opens the attached menu itself when the button is released.
                    GetType(NotifyIcon).GetMethod("ShowContextMenu", BindingFlags.Instance Or BindingFlags.NonPublic)?.Invoke(notifyIcon, Nothing)
                    ' The first press ends here; later presses reach only the check below.
                    Return
                End If

                ' Reattaches the main menu when an earlier left press left the volume menu
                ' attached.
                If notifyIcon.ContextMenuStrip IsNot notifyContextMenu Then notifyIcon.ContextMenuStrip = notifyContextMenu
            End If
        End Sub


        ''' <summary>
        ''' The by-artist flag starts False and its array starts as Nothing. The by-album and
        ''' by-genre flags below follow the same pattern, and the genre flag has no array beside it.
        ''' </summary>
        Private Shared isQuickTracksByArtistInitialised As Boolean = False
        Private Shared quickTrackArtists() As String


        Private Shared isQuickTracksByAlbumInitialised As Boolean = False
        Private Shared quickTrackAlbumAndArtists() As String

        Private Shared isQuickTracksByGenreInitialised As Boolean = False
    End Class
End Class
