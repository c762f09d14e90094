''' <summary>
''' Builds the player's right-click menu from playback, shuffle, output-device, send-to and search
''' items, and four constructor flags decide which items exist and where they sit. Play More and the
''' output-device items come from an internal PlayContextMenu. OnOpening refreshes enabled, checked
''' and text states from the playing track, the player and the stored settings each time the menu
''' opens. The shuffle handlers write the chosen mode to both the play manager and the settings, so
''' the next OnOpening shows it checked. AutoClose is set back to True on every opening because the
''' embedded controls row may clear it during a press.
''' </summary>
Friend NotInheritable Class PlayerContextMenuStrip : Inherits Controls.CustomContextMenuStrip
    Private ReadOnly PlayerControlsMenuItem As PlayerContolsMenuItem
    Private ReadOnly OutputDeviceMenuItem As Controls.CustomToolStripMenuItem
    Private ReadOnly SearchLocateAtSourceMenuItem As ToolStripCommandItem
    Private ReadOnly SearchMenuItem As SearchMenuItem
    Private ReadOnly PlayMoreMenuItem As Controls.CustomToolStripMenuItem
    Public ReadOnly StopNowMenuItem As Controls.CustomToolStripMenuItem
    Private ReadOnly StopAfterCurrentMenuItem As Controls.CustomToolStripMenuItem
    Private ReadOnly ShuffleRandomlyMenuItem As Controls.CustomToolStripMenuItem
    Private ReadOnly ShuffleRatingBiasMenuItem As Controls.CustomToolStripMenuItem
    Private ReadOnly ShuffleRecentAddedBiasMenuItem As Controls.CustomToolStripMenuItem
    Private ReadOnly ShuffleSameArtistBiasMenuItem As Controls.CustomToolStripMenuItem
    Private ReadOnly ShuffleDifferentArtistBiasMenuItem As Controls.CustomToolStripMenuItem
    Private ReadOnly ShuffleByTrackMenuItem As Controls.CustomToolStripMenuItem
    Private ReadOnly ShuffleByAlbumMenuItem As Controls.CustomToolStripMenuItem
    Private ReadOnly AutoShutdownSeparator As ToolStripSeparator
    Private ReadOnly ActivateAutoShutdown As ToolStripCommandItem
    Private ReadOnly SendToMenuItem As SendToMenuItem
    Private ReadOnly AddToPlaylistMenuItem As SendToPlaylistMenuItem
    Private ReadOnly playMenu As PlayContextMenu

    ''' <summary>
    ''' Kept from the constructor because the search items are created only when it is True, and
    ''' OnOpening must not touch them otherwise.
    ''' </summary>
    Private enableSearchItems As Boolean

    ''' <summary>
    ''' Item order depends on the flags. With enableControls True, the controls row and output
    ''' device lead and the send-to items are left out. With it False, stop and shuffle items follow
    ''' Play More and the send-to items are appended. Search items go first when enableLayoutItems
    ''' is True and last otherwise.
    ''' </summary>
    Public Sub New(ByVal components As ComponentModel.Container, ByVal enableSearchItems As Boolean, ByVal enableLayoutItems As Boolean, ByVal enablePanelDockItems As Boolean, ByVal enableControls As Boolean)
        If components IsNot Nothing Then
            components.Add(Me)
        End If
        Me.enableSearchItems = enableSearchItems

        ' Created with no files and no content type; OnOpening initialises it with the playing
        ' track before each display.
        playMenu = New PlayContextMenu(Nothing, ContentType.None)
        PlayMoreMenuItem = playMenu.PlayMoreMenuItem

        'stop
        StopNowMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.Stop", "Stop"), ApplicationCommand.PlaybackStop)
        ' Visible only when enableControls is True; in the other layout it is still added to Items
        ' but stays hidden.
        StopNowMenuItem.Visible = enableControls

        StopAfterCurrentMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.StafCu", "Stop after Current"), ApplicationCommand.PlaybackStopAfterCurrent)

        ShuffleRandomlyMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.ShRa.2", "Shuffle Randomly"), AddressOf shuffleRandomlyMenuItem_Click)
        ShuffleRatingBiasMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.SwHRTF", "Shuffle with Higher Rated Tracks First"), AddressOf shuffleRatingBiasMenuItem_Click)
        ShuffleRecentAddedBiasMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.SwRecTF", "Shuffle with Recent Tracks First"), AddressOf shuffleRecentAddedBiasMenuItem_Click)
        ShuffleSameArtistBiasMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.SwSAB", "Shuffle with Same Artist Bias"), AddressOf shuffleSameArtistBiasMenuItem_Click)
        ShuffleDifferentArtistBiasMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.SwDAB", "Shuffle with Different Artist Bias"), AddressOf shuffleDifferentArtistBiasMenuItem_Click)
        ShuffleByTrackMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.ShTrIn", "Shuffle Tracks Individually"), AddressOf shuffleByTrackMenuItem_Click)
        ShuffleByAlbumMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.STbA", "Shuffle Tracks by Album"), AddressOf shuffleByAlbumMenuItem_Click)

        'search
        If enableSearchItems Then
            ' Starts with empty text; OnOpening picks the wording each time from whether the play
            ' manager has a playlist origin.
            SearchLocateAtSourceMenuItem = New ToolStripCommandItem(String.Empty, ApplicationCommand.GeneralLocateInCurrentNowPlayingTrack)
            SearchLocateAtSourceMenuItem.Visible = enablePanelDockItems

            SearchMenuItem = New SearchMenuItem(Nothing)
            ' The Jump to Playing Track command is inserted three places before the end of the
            ' search menu's drop-down, so that drop-down must already hold at least three items.
            SearchMenuItem.DropDownItems.Insert(SearchMenuItem.DropDownItems.Count - 3, New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.LoPlTr", "Jump to Playing Track"), ApplicationCommand.GeneralGotoNowPlayingTrack))

            If enableLayoutItems Then
                ' Layout mode puts the search items at the top; otherwise they are appended at the
                ' very end of the constructor.
                Me.Items.AddRange(New ToolStripItem() {SearchLocateAtSourceMenuItem, SearchMenuItem, New ToolStripSeparator()})
            End If
        End If

        ' Both target the playing file, and the send-to list is refreshed again each time its
        ' drop-down opens.
        SendToMenuItem = New SendToMenuItem(FileAutoSelectMode.PlayingFile, False)
        AddHandler SendToMenuItem.DropDownOpening, AddressOf sendToMenuItem_DropDownOpening
        AddToPlaylistMenuItem = New SendToPlaylistMenuItem(FileAutoSelectMode.PlayingFile)

        'others

        If enableControls Then
            PlayerControlsMenuItem = New PlayerContolsMenuItem
            ' With controls enabled, the custom-drawn controls row leads, and the output-device
            ' item is followed by a plain separator instead of the PlayContextMenu's own
            ' separator.
            Me.Items.AddRange(New ToolStripItem() {PlayerControlsMenuItem, New ToolStripSeparator,
                                               playMenu.OutputDeviceMenuItem, New ToolStripSeparator()})
        Else
            Me.Items.AddRange(New ToolStripItem() {playMenu.OutputDeviceMenuItem, playMenu.OutputDeviceSeparator})
        End If

        ' Play More follows the output device in both layouts but is hidden further down when
        ' enableControls is True.
        Me.Items.Add(PlayMoreMenuItem)

        Dim ShuffleSubMenu As Controls.CustomToolStripMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.ShSe", "Shuffle Settings"))
        ' The separator splits the five mutually exclusive shuffle modes from the two track/album
        ' grouping choices.
        ShuffleSubMenu.DropDownItems.AddRange(New ToolStripItem() {ShuffleRandomlyMenuItem, ShuffleRatingBiasMenuItem, ShuffleRecentAddedBiasMenuItem,
                                                           ShuffleSameArtistBiasMenuItem, ShuffleDifferentArtistBiasMenuItem,
                                                           New ToolStripSeparator(), ShuffleByTrackMenuItem, ShuffleByAlbumMenuItem})

        If Not enableControls Then
            Me.Items.AddRange(New ToolStripItem() {StopNowMenuItem, StopAfterCurrentMenuItem, ShuffleSubMenu})
        Else

            ' This branch runs only when enableControls is True, so this line always hides Play
            ' More.
            PlayMoreMenuItem.Visible = Not enableControls

            ' The auto-shutdown items are created hidden and only in this layout, which is why
            ' OnOpening checks ActivateAutoShutdown for Nothing.
            AutoShutdownSeparator = New ToolStripSeparator
            AutoShutdownSeparator.Visible = False
            ActivateAutoShutdown = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.AcAu", "Activate Auto-Shutdown"), ApplicationCommand.GeneralActivateAutoShutdown)
            ActivateAutoShutdown.Visible = False
            Me.Items.AddRange(New ToolStripItem() {StopNowMenuItem, StopAfterCurrentMenuItem,
                                                   New ToolStripSeparator(), ShuffleSubMenu,
                               AutoShutdownSeparator, ActivateAutoShutdown})

        End If

        If Not enableControls Then
            ' The send-to items are placed on the strip only without the controls row, though they
            ' are created and updated in OnOpening in both layouts.
            Me.Items.AddRange(New ToolStripItem() {New ToolStripSeparator, SendToMenuItem, AddToPlaylistMenuItem})
        End If

        If enableSearchItems AndAlso Not enableLayoutItems Then
            Me.Items.AddRange(New ToolStripItem() {New ToolStripSeparator(), SearchLocateAtSourceMenuItem, SearchMenuItem})
        End If
    End Sub

    ''' <summary>
    ''' playMenu is never added to Items, and the two send-to items are added only when
    ''' enableControls is False, so each is disposed here directly before the base strip is
    ''' disposed.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        SendToMenuItem.Dispose()
        AddToPlaylistMenuItem.Dispose()
        playMenu.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub OnOpening(ByVal e As ComponentModel.CancelEventArgs)
        ' Restores auto-closing in case an earlier press on the controls row turned it off.
        Me.AutoClose = True

        Dim songArtist As String
        Dim playingFiles As Media.MediaFile()
        ' With nothing playing, the file array and artist are empty, so PlayContextMenu is still
        ' initialised and the dependent items are disabled below.
        Dim playingFile As Media.MediaFile = Media.Player.CurrentMedia
        If playingFile Is Nothing Then
            songArtist = String.Empty
            playingFiles = {}
        Else
            songArtist = playingFile(Media.TagCode.Artist)
            playingFiles = {playingFile}
        End If

        playMenu.Initialise(playingFiles, songArtist, Nothing)

        If playingFile Is Nothing Then
            If enableSearchItems Then
                SearchLocateAtSourceMenuItem.Enabled = False
                SearchMenuItem.Enabled = False
            End If
            PlayMoreMenuItem.Enabled = False
            StopAfterCurrentMenuItem.Enabled = False
        Else
            If enableSearchItems Then
                SearchLocateAtSourceMenuItem.Enabled = True
                SearchMenuItem.Enabled = True
                ' The search menu is initialised only while a track is playing, with the file, the
                ' Artist tag code and that tag's value.
                SearchMenuItem.Initialise(playingFiles, Media.TagCode.Artist, songArtist, Nothing)
            End If

            PlayMoreMenuItem.Enabled = True
            StopAfterCurrentMenuItem.Enabled = True
        End If

        StopAfterCurrentMenuItem.Checked = Media.Player.StopAfterCurrent

        ' A check mark appears on exactly one of the five mode items when the stored mode matches
        ' one of them; any other mode leaves all five unchecked.
        ShuffleRandomlyMenuItem.CheckState = If(Settings.PlayerSettings.List.ShuffleMode = ShuffleMode.Random, CheckState.Checked, CheckState.Unchecked)
        ShuffleRatingBiasMenuItem.CheckState = If(Settings.PlayerSettings.List.ShuffleMode = ShuffleMode.HigherRating, CheckState.Checked, CheckState.Unchecked)
        ShuffleRecentAddedBiasMenuItem.CheckState = If(Settings.PlayerSettings.List.ShuffleMode = ShuffleMode.RecentAdded, CheckState.Checked, CheckState.Unchecked)
        ShuffleSameArtistBiasMenuItem.CheckState = If(Settings.PlayerSettings.List.ShuffleMode = ShuffleMode.SameArtist, CheckState.Checked, CheckState.Unchecked)
        ShuffleDifferentArtistBiasMenuItem.CheckState = If(Settings.PlayerSettings.List.ShuffleMode = ShuffleMode.DifferentArtist, CheckState.Checked, CheckState.Unchecked)

        ' The track/album pair works the same way on the stored ShuffleBy value, independently of
        ' the mode items.
        ShuffleByTrackMenuItem.CheckState = If(Settings.PlayerSettings.List.ShuffleBy = ShuffleByMode.Track, CheckState.Checked, CheckState.Unchecked)
        ShuffleByAlbumMenuItem.CheckState = If(Settings.PlayerSettings.List.ShuffleBy = ShuffleByMode.Album, CheckState.Checked, CheckState.Unchecked)

        ShuffleSameArtistBiasMenuItem.CheckState = If(Settings.PlayerSettings.List.ShuffleMode = ShuffleMode.SameArtist, CheckState.Checked, CheckState.Unchecked)
        ShuffleDifferentArtistBiasMenuItem.CheckState = If(Settings.PlayerSettings.List.ShuffleMode = ShuffleMode.DifferentArtist, CheckState.Checked, CheckState.Unchecked)

        If enableSearchItems Then
            ' A non-empty playlist origin selects the "at Source" wording; otherwise the item
            ' refers to the current tab.
            If Not Media.PlayManager.PlaylistOrigin.IsEmpty Then
                SearchLocateAtSourceMenuItem.Text = Localisation.GetTranslation("Main.menu.LPTiaSo", "Locate Playing Track at Source")
            Else
                SearchLocateAtSourceMenuItem.Text = Localisation.GetTranslation("Main.menu.LPTiCT", "Locate Playing Track in Current Tab")
            End If
        End If

        ' Both send-to items are enabled only while a track is playing.
        SendToMenuItem.Enabled = playingFile IsNot Nothing
        AddToPlaylistMenuItem.Enabled = playingFile IsNot Nothing

        If Not ActivateAutoShutdown Is Nothing Then
            ActivateAutoShutdown.Checked = Settings.EnvironmentConfiguration.AutoShutdown.Activated
        End If
        ' The base call runs after every state is set, so Opening subscribers and the shown menu
        ' see the refreshed values.
        MyBase.OnOpening(e)
    End Sub

    Private Sub sendToMenuItem_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs)
        ' Reads CurrentMedia when the drop-down opens, which can differ from the track seen in
        ' OnOpening if playback moved on while the menu was open.
        SendToMenuItem.SetSendToDevicePlaylist(False)
        SendToMenuItem.SetSendToItems({Media.Player.CurrentMedia})
    End Sub

    ''' <summary>
    ''' The three unbiased modes reset the stored same-artist bias to 0 but, unlike the artist
    ''' modes, pass no bias to the play manager.
    ''' </summary>
    Private Sub shuffleRandomlyMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Media.PlayManager.ShuffleMode = ShuffleMode.Random
        Settings.PlayerSettings.List.ShuffleMode = ShuffleMode.Random
        Settings.PlayerSettings.List.ShuffleSameArtistBias = 0
    End Sub

    Private Sub shuffleRatingBiasMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Media.PlayManager.ShuffleMode = ShuffleMode.HigherRating
        Settings.PlayerSettings.List.ShuffleMode = ShuffleMode.HigherRating
        Settings.PlayerSettings.List.ShuffleSameArtistBias = 0
    End Sub

    Private Sub shuffleRecentAddedBiasMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Media.PlayManager.ShuffleMode = ShuffleMode.RecentAdded
        Settings.PlayerSettings.List.ShuffleMode = ShuffleMode.RecentAdded
        Settings.PlayerSettings.List.ShuffleSameArtistBias = 0
    End Sub

    ''' <summary>
    ''' Artist modes store a bias of 0.5 for same artist or -0.5 for different artist, then copy the
    ''' stored value to the play manager, so the setting must be written first.
    ''' </summary>
    Private Sub shuffleSameArtistBiasMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Settings.PlayerSettings.List.ShuffleMode = ShuffleMode.SameArtist
        Media.PlayManager.ShuffleMode = ShuffleMode.SameArtist
        Settings.PlayerSettings.List.ShuffleSameArtistBias = 0.5
        Media.PlayManager.SameArtistBias = Settings.PlayerSettings.List.ShuffleSameArtistBias
    End Sub

    Private Sub shuffleDifferentArtistBiasMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Settings.PlayerSettings.List.ShuffleMode = ShuffleMode.DifferentArtist
        Media.PlayManager.ShuffleMode = ShuffleMode.DifferentArtist
        Settings.PlayerSettings.List.ShuffleSameArtistBias = -0.5
        Media.PlayManager.SameArtistBias = Settings.PlayerSettings.List.ShuffleSameArtistBias
    End Sub

    ''' <summary>
    ''' Grouping is independent of the mode, so choosing track or album leaves the shuffle mode
    ''' unchanged.
    ''' </summary>
    Private Sub shuffleByTrackMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Media.PlayManager.ShuffleBy = ShuffleByMode.Track
        Settings.PlayerSettings.List.ShuffleBy = ShuffleByMode.Track
    End Sub

    Private Sub shuffleByAlbumMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Media.PlayManager.ShuffleBy = ShuffleByMode.Album
        Settings.PlayerSettings.List.ShuffleBy = ShuffleByMode.Album
    End Sub

    Private Sub controlsCrossfadeMainMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Flips the stored crossfade flag in settings only, without informing the play manager.
        Settings.PlayerSettings.Dsp.CrossfadeEnabled = Not Settings.PlayerSettings.Dsp.CrossfadeEnabled
    End Sub
End Class
