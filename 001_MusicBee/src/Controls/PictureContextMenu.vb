' Artwork menu for a track's embedded pictures. It lists each picture as a checkable item at the
' top, lets the user pick which one to show, toggles cover rotation, and saves chosen, pasted or
' web-found pictures into the source files' tags. SetImages must be called whenever the displayed
' track changes: it rebuilds the picture list and records the files, origin and index that the
' other handlers use. A pick from the selected tracks raises PictureIndexChanged, while any other
' pick moves the now-playing rotation.
Imports System.Windows.Forms
Imports MusicBee, MusicBee.Api
Imports MusicBee.Core
Imports MusicBee.Media

Namespace Controls
Friend NotInheritable Class PictureContextMenu
    Inherits PictureBaseContextMenu

    Public Event PictureIndexChanged(pictureIndex As Integer)
    Private ReadOnly parent As Control

    ''' <summary>
    ''' sourceFiles are the files that receive saved artwork, while masterFile supplies the picture
    ''' list and the tags used for searching.
    ''' </summary>
    Private masterFile As MediaFile, sourceFiles As New List(Of MediaFile), sourceFileOrigin As TrackDisplaySource
    Private imageItems As List(Of ToolStripItem) = Nothing, pictureIndex As Integer = 0

    Private ReadOnly getArtworkHandler As GetArtworkHandler

    Public Sub New(parent As Control, getArtworkHandler As GetArtworkHandler)
        Me.parent = parent
        Me.getArtworkHandler = getArtworkHandler
        ' Not hosted, so the search item saves found artwork to the files itself and then calls
        ' InternetSearchComplete.
        Initialise(False, AddressOf InternetSearchBegin, AddressOf InternetSearchComplete)
        ' Lets Save write a web-found picture into the files when downloaded covers are not
        ' auto-saved.
        saveWebArtworkToHandler = AddressOf SaveArtwork
        ' The rotation item and its separator go above the base items, and picture items are later
        ' inserted above both.
        Items.Insert(0, rotateMenuItem)
        Items.Insert(1, rotateSeparator)
    End Sub

    Private ReadOnly rotateMenuItem As New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.RotIma", "Enable Image Rotation"), AddressOf rotateMenuItem_Click),
                     rotateSeparator As New ToolStripSeparator()

    Protected Overrides Sub OnOpening(e As System.ComponentModel.CancelEventArgs)
        MyBase.OnOpening(e)
        rotateMenuItem.Checked = Settings.GuiSettings.RotateCoverArt
        ' Choosing or searching for a picture only makes sense when there are files to save it to.
        choosePictureMenuItem.Enabled = sourceFiles.Count > 0
        searchInternetMenuItem.Enabled = sourceFiles.Count > 0
    End Sub
    Protected Overrides Function GetSourceImage() As BufferedData
        Return getArtworkHandler.Invoke()
    End Function
    Public Sub SetImages(masterFile As MediaFile, fileOrigin As TrackDisplaySource, pictureIndex As Integer, imageFromWeb As Boolean, originalFiles As List(Of MediaFile))
        Me.masterFile = masterFile
        sourceFiles.Clear()
        If masterFile IsNot Nothing Then
            If originalFiles Is Nothing Then
                sourceFiles.Add(masterFile)
            Else
                sourceFiles.AddRange(originalFiles)
            End If
            choosePictureMenuItem.DefaultPath = masterFile.Url.FolderPath
        End If
        sourceFileOrigin = fileOrigin
        Me.pictureIndex = pictureIndex
        ' A pictureIndex of -1 means no picture is shown, which disables Save and Copy.
        hasImage = Not pictureIndex = -1
        sourceImageFromWeb = imageFromWeb
        SuspendLayout()
        If imageItems Is Nothing Then
            imageItems = New List(Of ToolStripItem)
            ' On the first call one separator is added at the top. Picture items are later
            ' inserted above it, so when there are none, Items(0) is this separator.
            Items.Insert(0, New ToolStripSeparator)
        Else
            ' Removing indexes from count-1 down to 0 works because the previous picture items
            ' occupy the first positions.
            For i = imageItems.Count - 1 To 0 Step -1
                Items.RemoveAt(i)
                imageItems(i).Dispose()
            Next
            imageItems.Clear()
        End If
        If masterFile Is Nothing OrElse masterFile.Artwork.Count = 0 Then
            ' With no pictures, the separator now at the top is hidden.
            Items(0).Visible = False
        Else
            Dim labels As New List(Of String)
            For Each picture In masterFile.Artwork
                If picture.Category = Media.PictureCategory.Unknown Then
                    labels.Add(Localisation.GetTranslation("Main.menu.UnknCat", "Not Labeled"))
                Else
                    labels.Add(Media.Picture.GetPictureCategoryName(picture.Category))
                End If
            Next

            Items(0).Visible = True
            For i = 0 To labels.Count - 1
                ' The label is one-based but Tag holds the zero-based index, for example i = 1
                ' gives "Image 2: <category>" with Tag 1.
                Dim menuItem As New CustomToolStripMenuItem(String.Format(Localisation.GetTranslation("Main.menu.Image", "Image {0}: {1}"), i + 1, labels(i)), AddressOf imageList_ItemClick) With {
                    .Tag = i
                }
                menuItem.CheckState = If(i = pictureIndex, CheckState.Checked, CheckState.Unchecked)
                imageItems.Add(menuItem)
                Items.Insert(i, menuItem)
            Next
        End If
        ResumeLayout()
    End Sub
    Private Sub imageList_ItemClick(sender As Object, e As EventArgs)
        Dim menuItem = DirectCast(sender, CustomToolStripMenuItem)
        ' Unchecks the picture items, which all sit before the first separator.
        For i = 0 To Items.Count - 1
            If TypeOf Items(i) Is ToolStripSeparator Then Exit For
            DirectCast(Items(i), CustomToolStripMenuItem).Checked = False
        Next
        Dim pictureIndex = CInt(menuItem.Tag)
        menuItem.Checked = True
        If sourceFileOrigin = TrackDisplaySource.SelectedTracks Then
            RaiseEvent PictureIndexChanged(pictureIndex)
        Else
            AlbumArtworkManager.NowPlaying.SetPictureRotationIndex(pictureIndex)
        End If
    End Sub
    Private Sub rotateMenuItem_Click(sender As Object, e As EventArgs)
        Settings.GuiSettings.RotateCoverArt = Not Settings.GuiSettings.RotateCoverArt
        AlbumArtworkManager.NowPlaying.SetPictureRotation(Settings.GuiSettings.RotateCoverArt)
    End Sub
    Protected Overrides Sub OnPictureChanging(imageData As BufferedData, Optional sourceUrl As Url = Nothing)
        SaveArtwork(imageData)
    End Sub
    Private Sub SaveArtwork(imageData As BufferedData)
        If sourceFiles.Count > 0 AndAlso imageData.HasValue Then
            ' Asks the user where and how to store the picture, using masterFile as the reference.
            ' A result of Nothing saves nothing.
            Dim picture = ArtworkHelper.GetPrimaryPictureSaveToInformation(ActiveWindow, masterFile, New ArtworkInformation(imageData), Url.Empty, TriState.UseDefault)
            If picture IsNot Nothing Then
                ArtworkHelper.SaveArtwork(sourceFiles, picture, 0, True, False)
                ' Other parts of the application are told that the artwork tag of these files
                ' changed.
                OnNotifyFilesUpdated(sourceFiles, TagCode.Artwork, False)
            End If
        End If
    End Sub
    Private Sub InternetSearchBegin(sender As Object, e As PictureSearchBeginEventArgs)
        ' The search works on a copy of the file list, so a later SetImages call does not alter
        ' it.
        e.SourceFiles = New List(Of MediaFile)(sourceFiles)
        ' The search item is enabled only when sourceFiles is non-empty, and SetImages fills
        ' sourceFiles only when masterFile is set.
        e.ArtistName = masterFile(TagCode.AlbumArtist)
        e.AlbumName = masterFile(TagCode.Album)
        e.TrackTitle = masterFile(TagCode.Title)
        ' The wait cursor stays until InternetSearchComplete restores it.
        parent.Cursor = Cursors.WaitCursor
    End Sub
    Private Sub InternetSearchComplete(sender As Object, e As PictureSearchCompleteEventArgs)
        parent.Cursor = Cursors.Default
    End Sub
End Class

End Namespace
