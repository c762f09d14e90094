' Base context menu for artwork, with save, copy, paste and choose-picture items and an optional
' internet search item. Subclasses supply the current picture through GetSourceImage and receive
' new pictures through OnPictureChanging. The base routes choose and paste clicks into
' OnPictureChanging, and routes Save through GetSourceImage. Subclasses set hasImage and
' sourceImageFromWeb before the base OnOpening runs, so the enabled states and the save label
' match the current picture. A subclass constructor calls Initialise to add the search item.
Imports System.ComponentModel, System.Windows.Forms, MusicBee, MusicBee.Api
Imports MusicBee.Core

Namespace Controls
Friend MustInherit Class PictureBaseContextMenu
    Inherits CustomContextMenuStrip

    ''' <summary>
    ''' hasImage decides whether Save and Copy are enabled on opening. sourceImageFromWeb, together
    ''' with saveWebArtworkToHandler, decides whether Save hands the picture to the handler or shows
    ''' a file dialog.
    ''' </summary>
    Protected hasImage, sourceImageFromWeb As Boolean, saveWebArtworkToHandler As SaveArtworkHandler
    Protected ReadOnly saveToMenuItem As New CustomToolStripMenuItem,
                       savePictureSeparator As New ToolStripSeparator(),
                       choosePictureMenuItem As New ChoosePictureMenuItem,
                       copyMenuItem As New CopyToolStripMenuItem,
                       pasteMenuItem As New PasteToolStripMenuItem
    ''' <summary>
    ''' Stays Nothing unless Initialise was given a search begin handler.
    ''' </summary>
    Protected searchInternetMenuItem As SearchInternetMenuItem

    Protected Sub New()
        ' This order fixes the layout: save, separator, copy, paste, separator, choose picture. A
        ' search item, if any, is appended after these.
        Items.AddRange({saveToMenuItem, savePictureSeparator, copyMenuItem, pasteMenuItem, New ToolStripSeparator(), choosePictureMenuItem})
        AddHandler choosePictureMenuItem.Click, AddressOf choosePictureMenuItem_Click
        AddHandler pasteMenuItem.Click, AddressOf pasteMenuItem_Click
        AddHandler saveToMenuItem.Click, AddressOf saveToMenuItem_Click
    End Sub
    Protected Sub Initialise(hosted As Boolean, searchBeginHandler As SearchBeginEventHandler, searchCompleteHandler As SearchCompleteEventHandler, Optional ByVal callerParameters As Object = Nothing)
        If searchBeginHandler IsNot Nothing Then
            searchInternetMenuItem = New SearchInternetMenuItem(hosted, Nothing, searchBeginHandler, searchCompleteHandler, callerParameters)
            Items.Add(searchInternetMenuItem)
        End If
    End Sub

    Public Property DefaultPicturePath As FolderLocation
        Get
            Return choosePictureMenuItem.DefaultPath
        End Get
        Set(value As FolderLocation)
            choosePictureMenuItem.DefaultPath = value
        End Set
    End Property
    Protected Overrides Sub OnOpening(e As CancelEventArgs)
        MyBase.OnOpening(e)
        ' While the application is locked the menu does not open at all.
        e.Cancel = Settings.EnvironmentSettings.ApplicationLocked
        saveToMenuItem.Enabled = hasImage
        ' The shorter "Save Picture" label appears only when the picture came from the web, a web
        ' handler exists and downloaded covers are not auto-saved. This is the same condition
        ' under which saveToMenuItem_Click passes the picture to the handler instead of opening a
        ' dialog.
        saveToMenuItem.Text = If(saveWebArtworkToHandler Is Nothing OrElse Not sourceImageFromWeb OrElse Settings.TaggingSettings.Artwork.AutoSaveDownloadedCovers,
            Localisation.GetTranslation("Main.menu.SaPiTo", "Save Picture To..."), Localisation.GetTranslation("Main.menu.SaPi", "Save Picture"))
        ' Paste is re-evaluated on every opening, from whether the clipboard currently holds an
        ' image.
        pasteMenuItem.SetEnabled()
        copyMenuItem.Enabled = hasImage
    End Sub
    ''' <summary>
    ''' Returns an empty BufferedData unless a subclass overrides it.
    ''' </summary>
    Protected Overridable Function GetSourceImage() As BufferedData

    End Function
    Private Sub choosePictureMenuItem_Click(sender As Object, url As Url)
        Dim image = ImagingHelper.GetData(url)
        ' A file picked from disk is no longer a web image, so a later Save goes through the file
        ' dialog.
        sourceImageFromWeb = False
        If image.HasValue Then
            OnPictureChanging(image, url)
            ' Copy is enabled at once because a picture now exists, even though hasImage is only
            ' refreshed on the next opening.
            copyMenuItem.Enabled = True
        End If
    End Sub
    Private Sub pasteMenuItem_Click(imageData As BufferedData)
        ' An exception thrown by OnPictureChanging is shown to the user as a paste error.
        Try
            sourceImageFromWeb = False
            If imageData.HasValue Then
                OnPictureChanging(imageData)
                copyMenuItem.Enabled = True
            End If
        Catch
            ConfirmationDialog.ShowError("Unable to paste the selected picture")
        End Try
    End Sub
    Private Sub saveToMenuItem_Click(sender As Object, e As EventArgs)
        Dim image = GetSourceImage()
        If sourceImageFromWeb AndAlso saveWebArtworkToHandler IsNot Nothing AndAlso Not Settings.TaggingSettings.Artwork.AutoSaveDownloadedCovers Then
            saveWebArtworkToHandler.Invoke(image)
        Else
            Using dialog As New SaveFileDialog()
                dialog.OverwritePrompt = True
                dialog.Title = Localisation.GetTranslation("Main.menu.SaPiTo", "Save Picture To...")
                dialog.InitialDirectory = CStr(DefaultPicturePath)
                dialog.DefaultExt = ".jpg"
                ' Suggests Cover.jpg as the file name, and OverwritePrompt makes the user confirm
                ' replacing an existing file.
                dialog.FileName = "Cover." & dialog.DefaultExt
                dialog.Filter = "All image files (*.jpg, *.jpeg, *.jpe, *.png)|*.jpg;*.jpeg;*.jpe;*.png"
                dialog.FilterIndex = 0
                If dialog.ShowDialog(ActiveWindow) = DialogResult.OK Then ImagingHelper.Save(image, dialog.FileName)
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Does nothing by default, so subclasses decide where a chosen or pasted picture goes.
    ''' sourceUrl is passed only for pictures chosen from a file.
    ''' </summary>
    Protected Overridable Sub OnPictureChanging(imageData As BufferedData, Optional sourceUrl As Url = Nothing)

    End Sub

    ''' <summary>
    ''' Copies whatever the owning menu's GetSourceImage returns, and Owner must be a
    ''' PictureBaseContextMenu for the cast to succeed.
    ''' </summary>
    Protected NotInheritable Class CopyToolStripMenuItem
        Inherits CustomToolStripMenuItem

        Public Sub New()
            Text = Localisation.GetTranslation("Main.menu.Copy", "Copy")
        End Sub
        Protected Overrides Sub OnClick(e As EventArgs)
            ClipboardManager.SetImage(DirectCast(Owner, PictureBaseContextMenu).GetSourceImage)
        End Sub
    End Class
    ''' <summary>
    ''' Raises its own Click only when the clipboard yields image data, so the handler never
    ''' receives an empty image.
    ''' </summary>
    Protected NotInheritable Class PasteToolStripMenuItem
        Inherits CustomToolStripMenuItem

        Public Sub New()
            Text = Localisation.GetTranslation("Main.menu.Paste", "Paste")
        End Sub
        Protected Overrides Sub OnClick(e As EventArgs)
            Dim imageData = ClipboardManager.GetImageData()
            If imageData.HasValue Then RaiseEvent Click(imageData)
        End Sub
        Public Sub SetEnabled()
            Enabled = ClipboardManager.ContainsImage
        End Sub

        Public Event Click(imageData As BufferedData)
    End Class
End Class
End Namespace
