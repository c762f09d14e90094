' Handles parts of the tray icon menu and sorts its quick track lists. The Now Playing item lazily
' creates one shared popup window, pins it above the bottom-right corner of the main window's
' working area, and shows it modally. When that popup closes, the shared reference is cleared, so
' the next click builds a new one. The rating and volume submenus refresh their state from the
' player each time they open. QuickTrackBucketSorter orders strings so empty values come first,
' then values starting with a non-letter, then the rest.
Partial Friend Class MusicBeeApplication

    Partial Friend Class NotificationTray

        Private Shared Sub nowPlayingMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
            If playingTracksWindow Is Nothing Then
                playingTracksWindow = New PlayingTracksPopupWindow()
                ' The FormClosed handler unhooks itself and nulls the shared field, so each popup
                ' instance is used for one showing only.
                AddHandler playingTracksWindow.FormClosed, New FormClosedEventHandler(AddressOf NotificationTray.playingTracksWindow_FormClosed)
            End If
            Dim workingArea As Rectangle = Screen.GetWorkingArea(MusicBeeApplication.MainWindow)
            ' Right edge sits 10 DPI-scaled pixels and bottom edge 3 scaled pixels inside the
            ' working area of the screen holding the main window.
            playingTracksWindow.Location = New Point(workingArea.Right - playingTracksWindow.Width - Display.DpiScaledPx(10), workingArea.Bottom - playingTracksWindow.Height - Display.DpiScaledPx(3))
            ' A local copy is kept because FormClosed fires inside ShowDialog and sets
            ' playingTracksWindow to Nothing before Dispose is reached.
            Dim shownWindow As Form = playingTracksWindow
            shownWindow.ShowDialog()
            shownWindow.Dispose()
        End Sub

        Private Shared Sub playingTracksWindow_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
            RemoveHandler playingTracksWindow.FormClosed, New FormClosedEventHandler(AddressOf NotificationTray.playingTracksWindow_FormClosed)
            playingTracksWindow = Nothing
        End Sub

        Private Shared Sub ratingMenuItem_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs)
            ratingMenuItem.SetMenu(Media.Player.CurrentMedia)
        End Sub

        Private Shared Sub volumeMenuItem_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs)
            SetVolumeMenuCheckState(volumeMenuItem.DropDownItems)
        End Sub

        ''' <summary>
        ''' Item 0 is checked only when muted; otherwise volume×10 is rounded by CInt and raised to
        ''' at least 1, e.g. 0.46 gives item 5 and 0.04 gives 0.4→0, raised to item 1.
        ''' </summary>
        Private Shared Sub SetVolumeMenuCheckState(ByVal items As ToolStripItemCollection)
            Dim volume As Integer
            If Media.Player.VolumeMute Then
                volume = 0
            Else
                volume = CInt((Media.Player.Volume * 10))
                If volume = 0 Then volume = 1
            End If
            ' Every entry in the collection must be a CustomToolStripMenuItem, or the loop's cast
            ' throws.
            For Each i As Controls.CustomToolStripMenuItem In items
                i.Checked = False
            Next
            DirectCast(items(volume), Controls.CustomToolStripMenuItem).Checked = True
        End Sub

        Private NotInheritable Class QuickTrackBucketSorter
            Inherits Comparer(Of String)

            Private isNameComparer As Boolean

            Public Sub New(ByVal isNameComparer As Boolean)
                MyBase.New()
                Me.isNameComparer = isNameComparer
            End Sub

            ''' <summary>
            ''' Both values are first passed through GetComparableArtistName when isNameComparer is
            ''' set. Any non-letter first character counts as '#', so "7 Seconds" sorts before
            ''' "Abba", while two letter-initial or two '#'-initial values fall back to a
            ''' case-insensitive current-culture compare.
            ''' </summary>
            Public Overrides Function Compare(ByVal value1 As String, ByVal value2 As String) As Integer
                If Me.isNameComparer Then
                    value1 = Media.MediaFileComparer.GetComparableArtistName(value1)
                    value2 = Media.MediaFileComparer.GetComparableArtistName(value2)
                End If
                If value1.Length = 0 Then
                    If value2.Length = 0 Then
                        Return 0
                    Else
                        Return -1
                    End If
                ElseIf value2.Length = 0 Then
                    Return 1
                Else
                    Dim char1 As Char = value1(0)
                    If Not Char.IsLetter(char1) Then char1 = "#"c
                    Dim char2 As Char = value2(0)
                    If Not Char.IsLetter(char2) Then char2 = "#"c
                    If (char1 <> "#"c AndAlso char2 <> "#"c) OrElse char1 = char2 Then
                        Return String.Compare(value1, value2, StringComparison.CurrentCultureIgnoreCase)
                    ElseIf char1 = "#"c Then
                        Return -1
                    Else
                        Return 1
                    End If
                End If
            End Function
        End Class

    End Class

    Friend Enum QuickTrackMenuType
        Artist
        Album
        Genre
    End Enum

End Class
