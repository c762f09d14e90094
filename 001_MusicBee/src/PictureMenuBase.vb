' Builds a context menu for a single picture, with choose, paste, paste-add, remove, copy and save
' entries, plus an internet search entry that AddPictureItem can insert. Pictures from the chooser
' or the clipboard all go through ApplyPicture. Copy and save read the current picture back
' through GetPicture. Both methods do nothing in this class and are meant to be overridden by
' subclasses. The hasPicture, canSaveDirect and saveHandler fields are set by subclasses, and each
' time the menu opens they decide whether copy and save are enabled and which save label shows.
Imports System.ComponentModel

Friend MustInherit Class PictureMenuBase
    Inherits PlacedContextMenu

#Region "Implementation"

    Protected hasPicture As Boolean
    ''' <summary>
    ''' True only while the picture may be handed to saveHandler instead of a file dialog. Every new
    ''' picture from the chooser or the clipboard sets it back to False.
    ''' </summary>
    Protected canSaveDirect As Boolean
    Protected saveHandler As ItemHandler
    Protected ReadOnly saveMenuItem As ScreenAwareMenuItem = New ScreenAwareMenuItem()
    Protected ReadOnly removeMenuItem As ScreenAwareMenuItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.Remove", "Remove"))
    Protected ReadOnly copyMenuItem As CopyItem = New CopyItem()
    Protected ReadOnly pasteMenuItem As PasteItem = New PasteItem(Localiser.GetText("Main.menu.Paste", "Paste"))
    Protected ReadOnly pasteAddMenuItem As PasteItem = New PasteItem(Localiser.GetText("Main.menu.PasteAdd", "Paste Add"))
    Protected searchMenuItem As SearchInternetMenuItem
    Protected ReadOnly chooseMenuItem As PictureChooserItem = New PictureChooserItem()

    Protected Sub New()
        Me.removeMenuItem.Visible = False
        Me.pasteAddMenuItem.Visible = False
        ' This order fixes the menu layout. AddPictureItem relies on the chooser being at index 0,
        ' so the search entry lands directly after it.
        Me.Items.AddRange(New ToolStripItem() {Me.chooseMenuItem, Me.pasteMenuItem, Me.pasteAddMenuItem, New ToolStripSeparator(), Me.removeMenuItem, Me.copyMenuItem, Me.saveMenuItem})
        Me.chooseMenuItem.AddPictureChosen(New PictureChooserItem.PictureChosenHandler(AddressOf Me.PictureChosen))
        ' Plain paste replaces the current picture, while the paste-add item passes addToExisting
        ' as True.
        AddHandler Me.pasteMenuItem.Pasted, Sub(picture As ByteBuffer)
                                                Me.PastePicture(picture, False)
                                            End Sub
        AddHandler Me.pasteAddMenuItem.Pasted, New PasteItem.PictureHandler(AddressOf Me.PasteAddPicture)
        AddHandler Me.saveMenuItem.Click, New EventHandler(AddressOf Me.SaveMenuItemClick)
    End Sub

    Protected Sub AddPictureItem(ByVal enabled As Boolean, ByVal handler As SessionEventHandler, ByVal itemHandler As ItemEventHandler, ByVal tag As Object)
        If handler IsNot Nothing Then
            ' If no session handler is given, no search entry is created and searchMenuItem stays
            ' Nothing.
            Me.searchMenuItem = New SearchInternetMenuItem(enabled, Nothing, handler, itemHandler, tag)
            Me.Items.Insert(1, Me.searchMenuItem)
        End If
    End Sub

    Public Function GetCurrentFolder() As FolderPath
        Return Me.chooseMenuItem.PictureFolder
    End Function

    Public Sub SetCurrentFolder(ByVal folder As FolderPath)
        Me.chooseMenuItem.PictureFolder = folder
    End Sub

    Protected Overrides Sub OnOpening(ByVal e As CancelEventArgs)
        MyBase.OnOpening(e)
        ' Opening is cancelled whenever AppEnvironment.adis is true. The lines below still run,
        ' but the menu does not show.
        e.Cancel = AppEnvironment.adis
        Me.saveMenuItem.Enabled = Me.hasPicture
        ' The short "Save Picture" label appears only when the same three tests in
        ' SaveMenuItemClick would send the picture to saveHandler. Every other case gets the
        ' dialog wording.
        Me.saveMenuItem.Text = If(Me.saveHandler Is Nothing OrElse Not Me.canSaveDirect OrElse TagSettings.ArtworkSettings.AutoSaveDownloaded, Localiser.GetText("Main.menu.SaPiTo", "Save Picture To..."), Localiser.GetText("Main.menu.SaPi", "Save Picture"))
        Me.copyMenuItem.Enabled = Me.hasPicture
        ' The paste entries are enabled only if the clipboard holds an image at the moment the
        ' menu opens.
        Me.pasteMenuItem.UpdateAvailability()
        Me.pasteAddMenuItem.UpdateAvailability()
    End Sub

    Protected Overridable Function GetPicture() As ByteBuffer
        Return Nothing
    End Function

    Private Sub PictureChosen(ByVal sender As Object, ByVal file As FilePath2)
        ' An empty buffer from the loader leaves the current picture untouched, but canSaveDirect
        ' has still been cleared.
        Dim picture As ByteBuffer = ImageLoader.fab(file)
        Me.canSaveDirect = False
        If picture.HasData() Then
            Me.ApplyPicture(picture, False, file)
            Me.copyMenuItem.Enabled = True
        End If
    End Sub

    Private Sub PasteAddPicture(ByVal picture As ByteBuffer)
        Me.PastePicture(picture, True)
    End Sub

    Private Sub PastePicture(ByVal picture As ByteBuffer, ByVal addToExisting As Boolean)
        Try
            Me.canSaveDirect = False
            If picture.HasData() Then
                Me.ApplyPicture(picture, addToExisting, Nothing)
                Me.copyMenuItem.Enabled = True
            End If
        Catch ex As Exception
            MessageDialog.ShowError("Unable to paste the selected picture")
        End Try
    End Sub

    Private Sub SaveMenuItemClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim picture As ByteBuffer = Me.GetPicture()
        ' Direct save needs all three conditions: a picture not replaced since the subclass set
        ' canSaveDirect, a handler, and automatic saving of downloads turned off.
        If Me.canSaveDirect AndAlso Me.saveHandler IsNot Nothing AndAlso Not TagSettings.ArtworkSettings.AutoSaveDownloaded Then
            Me.saveHandler.Invoke(picture)
            Return
        End If

        Using dialog As SaveFileDialog = New SaveFileDialog()
            dialog.OverwritePrompt = True
            dialog.Title = Localiser.GetText("Main.menu.SaPiTo", "Save Picture To...")
            ' The dialog starts in the chooser's current folder, so saving and choosing share one
            ' location.
            dialog.InitialDirectory = CType(Me.GetCurrentFolder(), String)
            dialog.DefaultExt = ".jpg"
            dialog.FileName = "Cover." & dialog.DefaultExt
            dialog.Filter = "All image files|*.bmp;*.gif;*.jpg;*.jpeg;*.jpe;*.jfif;*.jif;*.png"
            dialog.FilterIndex = 0
            If dialog.ShowDialog(Program.GetActiveForm()) = DialogResult.OK Then
                ImageLoader.ezv(picture, CType(dialog.FileName, FilePath2))
            End If
        End Using
    End Sub

    Protected Overridable Sub ApplyPicture(ByVal picture As ByteBuffer, ByVal addToExisting As Boolean, ByVal file As FilePath2)
    End Sub

#End Region

#Region "Inner classes"

    Protected NotInheritable Class PasteItem
        Inherits ScreenAwareMenuItem

        Public Event Pasted As PictureHandler

        Public Sub New(ByVal text As String)
            Me.Text = text
        End Sub

        Protected Overrides Sub OnClick(ByVal e As EventArgs)
            Dim picture As ByteBuffer = ClipboardHelper.GetClipboardImageData()
            ' A click when the clipboard holds no image data raises nothing.
            If picture.HasData() Then
                RaiseEvent Pasted(picture)
            End If
        End Sub

        Public Sub UpdateAvailability()
            Enabled = ClipboardHelper.ClipboardHasImage()
        End Sub

        Public Delegate Sub PictureHandler(ByVal picture As ByteBuffer)
    End Class

    Protected NotInheritable Class CopyItem
        Inherits ScreenAwareMenuItem

        Public Sub New()
            Me.Text = Localiser.GetText("Main.menu.Copy", "Copy")
        End Sub

        Protected Overrides Sub OnClick(ByVal e As EventArgs)
            ' The owning menu must be a PictureMenuBase, otherwise the cast throws. The copied
            ' data comes from the subclass's GetPicture.
            ClipboardHelper.SetClipboardImage(DirectCast(Me.Owner, PictureMenuBase).GetPicture())
        End Sub
    End Class

#End Region

End Class
