''' <summary>
''' Hosts an artwork save panel in a form, placed at the location given to the constructor. Load
''' titles the form with the track name, hands every argument to the panel, fits the client area to
''' the panel's size, and keeps the form within bounds. Load should run before the form is shown,
''' because it is what adds the panel. When the panel raises PanelClosing, its result becomes the
''' form's DialogResult.
''' </summary>
Friend NotInheritable Class ArtworkSaveAsDialog
    Inherits Controls.Form
    Private ReadOnly mainPanel As New ArtworkSaveAsPanel(Me)
    Public Sub New(location As Point)
        Me.Location = location
        AddHandler mainPanel.PanelClosing, AddressOf mainPanel_PanelClosing
    End Sub

    Public Sub Load(sourceArtwork As Media.ArtworkInformation, trackName As String, picture As Media.Picture,
        targetFile As Media.MediaFile, organisedPictureUrl As Url, sourcePictureUrl As Url,
        allowSaveAsDefault As Boolean, isFolderLinkAllowed As Boolean)
        Text = String.Format(Localisation.GetTranslation("Art.msg.Ar0", "Artwork: {0}"), trackName)
        mainPanel.Load(sourceArtwork, trackName, picture, targetFile, organisedPictureUrl, sourcePictureUrl,
            allowSaveAsDefault, isFolderLinkAllowed)
        mainPanel.Location = SetClientSize(mainPanel.Size)
        Controls.Add(mainPanel)
        SetBoundedLocation(Me, Location, True)
    End Sub

    Private Sub mainPanel_PanelClosing(result As DialogResult, state As Object)
        DialogResult = result
    End Sub
End Class
