' Builds the right-click menu for the artist picture. Its items suspend or advance the backdrop
' rotation, paste or save the current picture, and ban it, and the shared web-link items follow
' them. Initialise sets visibility and enabled state from the current player, backdrop and
' clipboard state, so it belongs before each display. The click handlers act on the now-playing
' backdrop, and a paste that saves raises ArtworkPasted with the image.
Imports System.Drawing
Imports System.Windows.Forms
Imports MusicBee.Controls
Imports MusicBee.Media

Friend NotInheritable Class ArtistPictureContextMenu
    Inherits CustomContextMenuStrip


#Region "Container definitions"

    Private ReadOnly suspendRotationMenuItem As ToolStripCommandItem
    Private ReadOnly skipPictureMenuItem As CustomToolStripMenuItem
    Private ReadOnly suspendRotationSeparator As ToolStripSeparator
    Private ReadOnly pasteArtworkMenuItem As CustomToolStripMenuItem
    Private ReadOnly saveArtworkMenuItem As CustomToolStripMenuItem
    Private ReadOnly pasteArtworkSeparator As ToolStripSeparator
    Private ReadOnly banArtworkMenuItem As CustomToolStripMenuItem
    Private ReadOnly banArtworkSeparator As ToolStripSeparator

#End Region


#Region "Constructor"

    Public Sub New()
        ' This item has no click handler here; it is bound to the ViewPauseArtworkRotation
        ' command, and Initialise sets its check mark.
        Me.suspendRotationMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.SusArtRot", "Suspend Artwork Rotation"), ApplicationCommand.ViewPauseArtworkRotation)
        Me.skipPictureMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.SkipPic", "Next Picture"), AddressOf Me.skipPictureMenuItem_Click)
        Me.suspendRotationSeparator = New ToolStripSeparator
        Me.pasteArtworkMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.PasteArtPic", "Paste Artist Picture"), AddressOf Me.pasteArtworkMenuItem_Click)
        Me.saveArtworkMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.SaveArtPic", "Save Artist Picture"), AddressOf Me.saveArtworkMenuItem_Click)
        Me.pasteArtworkSeparator = New ToolStripSeparator
        Me.banArtworkMenuItem = New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.BanArtPic", "Ban Picture"), AddressOf Me.banArtworkMenuItem_Click)
        Me.banArtworkSeparator = New ToolStripSeparator

        Me.Items.AddRange(New ToolStripItem() {Me.suspendRotationMenuItem, Me.skipPictureMenuItem, Me.suspendRotationSeparator, Me.pasteArtworkMenuItem, Me.saveArtworkMenuItem, Me.pasteArtworkSeparator, Me.banArtworkMenuItem, Me.banArtworkSeparator})

        ' The web-link items are added after the ban separator, so they stay in the menu when
        ' Initialise hides the artwork items.
        OpenWebLinkMenuItems.AddItemsToContextMenu(Me, False)
    End Sub

#End Region


#Region "Public methods"

    ''' <summary>
    ''' One flag shows or hides every artwork item and separator together. Enabled states are still
    ''' set while the items are hidden, except for paste.
    ''' </summary>
    Public Sub Initialise(ByVal showArtworkMenuItems As Boolean)

        Me.suspendRotationMenuItem.Visible = showArtworkMenuItems
        Me.suspendRotationMenuItem.Checked = Player.SuspendWhileNotPlaying

        Me.skipPictureMenuItem.Visible = showArtworkMenuItems
        ' Skipping is offered only while playback is in the Playing state.
        Me.skipPictureMenuItem.Enabled = (Player.PlayState = PlayState.Playing)

        Me.suspendRotationSeparator.Visible = showArtworkMenuItems

        Me.saveArtworkMenuItem.Visible = showArtworkMenuItems
        ' Saving needs a local picture URL, while banning needs the web link. A picture with a URL
        ' but no web link can therefore be saved but not banned.
        Me.saveArtworkMenuItem.Enabled = Not ArtistManager.Backdrops.NowPlaying.ActivePictureUrl.IsEmpty

        Me.pasteArtworkSeparator.Visible = showArtworkMenuItems
        Me.pasteArtworkMenuItem.Visible = showArtworkMenuItems
        Me.banArtworkMenuItem.Visible = showArtworkMenuItems
        Me.banArtworkMenuItem.Enabled = Not ArtistManager.Backdrops.NowPlaying.ActivePictureWebLink.IsEmpty
        Me.banArtworkSeparator.Visible = showArtworkMenuItems

        ' The clipboard is only queried when the paste item will actually be visible.
        If showArtworkMenuItems Then
            Me.pasteArtworkMenuItem.Enabled = ClipboardManager.ContainsImage
        End If
    End Sub

#End Region


#Region "Private methods"

    Private Sub skipPictureMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Clearing the suspend flag first means the requested skip takes effect even if rotation
        ' had been paused.
        Player.SuspendWhileNotPlaying = False
        ArtistManager.Backdrops.NowPlaying.SkipPicture = True
    End Sub

    Private Sub banArtworkMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' After the ban, the picture is skipped in the same way as Next Picture, so the banned
        ' image leaves the display at once.
        ArtistManager.Backdrops.BanPicture(ArtistManager.Backdrops.NowPlaying.ActivePictureWebLink)
        Player.SuspendWhileNotPlaying = False
        ArtistManager.Backdrops.NowPlaying.SkipPicture = True
    End Sub

    Private Sub saveArtworkMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' The URL is loaded as a bitmap from its path. A failure to load or to save shows the
            ' same error.
            Using image As New Bitmap(CStr(ArtistManager.Backdrops.NowPlaying.ActivePictureUrl))
                ArtworkHelper.SaveArtistPicture(Localisation.GetTranslation("Main.menu.SaveArtPic", "Save Artist Picture"), image)
            End Using
        Catch
            ConfirmationDialog.ShowError(Localisation.GetTranslation("Main.msg.FailSap", "Failed to save the artist picture"))
        End Try
    End Sub

    Private Sub pasteArtworkMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Using image As Bitmap = ClipboardManager.GetImage()
                ' The event fires only when the save returns a non-empty result. It fires inside
                ' the Using block, so handlers get an image that is disposed once they return.
                If Not ArtworkHelper.SaveArtistPicture(Localisation.GetTranslation("Main.menu.PasteArtPic", "Paste Artist Picture"), image).IsEmpty Then RaiseEvent ArtworkPasted(image)
            End Using
        Catch
            ConfirmationDialog.ShowError(Localisation.GetTranslation("Main.msg.FailSap", "Failed to save the artist picture"))
        End Try
    End Sub

#End Region


#Region "Events"

    Public Event ArtworkPasted(ByVal image As Bitmap)

#End Region

End Class
