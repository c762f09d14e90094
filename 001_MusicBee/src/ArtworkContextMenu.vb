''' <summary>
''' Builds the right-click menu for the rotating artist picture and keeps its items in step with
''' playback, settings and the clipboard. The constructor creates the items in display order and
''' lets WebLinksMenu append its entries after the last separator. UpdateVisibility is called with
''' one flag that shows or hides every artwork entry, and it also refreshes checked and enabled
''' states from the rotator's current file. The Next and Ban handlers both switch rotation back on
''' and raise the rotator's skip flag. The Paste and Save handlers go through the artwork save
''' dialog and turn any exception into the same error message.
''' </summary>
Friend NotInheritable Class ArtworkContextMenu
    Inherits PlacedContextMenu

    Private ReadOnly suspendRotationItem As CommandMenuItem
    Private ReadOnly nextPictureItem As ScreenAwareMenuItem
    Private ReadOnly firstSeparator As ToolStripSeparator
    Private ReadOnly pastePictureItem As ScreenAwareMenuItem
    Private ReadOnly savePictureItem As ScreenAwareMenuItem
    Private ReadOnly secondSeparator As ToolStripSeparator
    Private ReadOnly banPictureItem As ScreenAwareMenuItem
    Private ReadOnly thirdSeparator As ToolStripSeparator

    Public Sub New()
        suspendRotationItem = New CommandMenuItem(Localiser.GetText("Main.menu.SusArtRot", "Suspend Artwork Rotation"), MusicBee.ApplicationCommand.ViewPauseArtworkRotation)
        nextPictureItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.SkipPic", "Next Picture"), New EventHandler(AddressOf NextPicture_Click))
        firstSeparator = New ToolStripSeparator()
        pastePictureItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.PasteArtPic", "Paste Artist Picture"), New EventHandler(AddressOf PastePicture_Click))
        ' The current file is loaded into a Bitmap only for the length of the save call. Finally
        ' disposes it whether or not the save succeeds, and a failure to load or save falls
        ' through to the single failure message.
        savePictureItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.SaveArtPic", "Save Artist Picture"), New EventHandler(
            Sub(sender As Object, e As EventArgs)
                Try
                    Dim picture As New Bitmap(CStr(ArtistData.ArtworkLocator.ArtworkRotator.CurrentFile))
                    Try
                        ArtworkService.SaveArtworkAs(Localiser.GetText("Main.menu.SaveArtPic", "Save Artist Picture"), picture)
                    Finally
                        picture.Dispose()
                    End Try
                Catch ex As Exception
                    MessageDialog.ShowError(Localiser.GetText("Main.msg.FailSap", "Failed to save the artist picture"))
                End Try
            End Sub))
        secondSeparator = New ToolStripSeparator()
        banPictureItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.BanArtPic", "Ban Picture"), New EventHandler(AddressOf BanPicture_Click))
        thirdSeparator = New ToolStripSeparator()
        ' The order of this array is the order shown in the menu, so the web links added next
        ' appear after the third separator.
        Me.Items.AddRange(New ToolStripItem() {suspendRotationItem, nextPictureItem, firstSeparator, pastePictureItem, savePictureItem, secondSeparator, banPictureItem, thirdSeparator})
        WebLinksMenu.AddWebLinksToMenu(DirectCast(Me, PlacedContextMenu))
    End Sub

    Public Sub UpdateVisibility(ByVal visible As Boolean)
        suspendRotationItem.Visible = visible
        ' Checked is the inverse of the rotation setting, so the item shows a tick while rotation
        ' is switched off.
        suspendRotationItem.Checked = Not Settings.ArtistPicRotationEnabled
        nextPictureItem.Visible = visible
        ' Next Picture is only enabled while playback is in the Playing state.
        nextPictureItem.Enabled = PlaybackService.CurrentState = PlayState.Playing
        firstSeparator.Visible = visible
        savePictureItem.Visible = visible
        ' Save and Ban both need a current file, so an empty path disables both.
        savePictureItem.Enabled = Not ArtistData.ArtworkLocator.ArtworkRotator.CurrentFile.IsEmpty()
        secondSeparator.Visible = visible
        pastePictureItem.Visible = visible
        banPictureItem.Visible = visible
        banPictureItem.Enabled = Not ArtistData.ArtworkLocator.ArtworkRotator.CurrentFile.IsEmpty()
        thirdSeparator.Visible = visible
        ' The clipboard is only queried when the menu is shown, so a hidden Paste item keeps
        ' whatever Enabled state it last had.
        If visible Then
            pastePictureItem.Enabled = ClipboardHelper.ClipboardHasImage()
        End If
    End Sub

    Private Sub NextPicture_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Rotation is switched back on together with the skip flag, so choosing Next Picture also
        ' ends a suspension set through the first menu item.
        Settings.ArtistPicRotationEnabled = True
        ArtistData.ArtworkLocator.ArtworkRotator._skipRequested = True
    End Sub

    Private Sub BanPicture_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The picture is banned by its source file. When the current file has a .dat or .tmp
        ' extension, that file is deleted as well, and files with any other extension stay on
        ' disk.
        ArtistData.ArtworkLocator.BanPicture(ArtistData.ArtworkLocator.ArtworkRotator.CurrentSourceFile)
        Dim extension As String = ArtistData.ArtworkLocator.ArtworkRotator.CurrentFile.GetExtension()
        If extension = ".dat" OrElse extension = ".tmp" Then
            FileServices.FileServices.FileService.DeleteFile(ArtistData.ArtworkLocator.ArtworkRotator.CurrentFile, True)
        End If
        Settings.ArtistPicRotationEnabled = True
        ArtistData.ArtworkLocator.ArtworkRotator._skipRequested = True
    End Sub

    Private Sub PastePicture_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Using disposes the clipboard bitmap even when the save throws, and the exception is
            ' then shown as the shared failure message.
            Using picture As Bitmap = ClipboardHelper.GetClipboardImage()
                ' The rotator is reset only when SaveArtworkAs returns a non-empty result, so an
                ' empty result, for example from a cancelled save, leaves it untouched.
                If Not ArtworkService.SaveArtworkAs(Localiser.GetText("Main.menu.PasteArtPic", "Paste Artist Picture"), picture).IsEmpty() Then
                    ArtistData.ArtworkLocator.ArtworkRotator.Reset()
                End If
            End Using
        Catch ex As Exception
            MessageDialog.ShowError(Localiser.GetText("Main.msg.FailSap", "Failed to save the artist picture"))
        End Try
    End Sub
End Class

''' <summary>
''' Base class for menu items that carry an ArtworkSourceInfo. The constructor resets SourceInfo to
''' its default, so a derived item has none until a caller assigns one.
''' </summary>
Friend MustInherit Class ArtworkMenuItem
    Inherits ScreenAwareMenuItem

    Public SourceInfo As ArtworkSourceInfo

    Public Sub New(ByVal text As String)
        MyBase.New(text)
        SourceInfo = Nothing
    End Sub
End Class
