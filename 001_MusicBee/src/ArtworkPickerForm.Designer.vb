<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ArtworkPickerForm
    Inherits ThemedUserControl

    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            _userClosing = True
            If _arialUnderline IsNot Fonts.UnderlineFont Then
                _arialUnderline.Dispose()
                _arialUnderline = Nothing
            End If
            DisposeImageSearchThreads()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private linkOrganisedCheck As CheckBoxControl2
    Private saveButton As MessageButton
    Private cancelButton As MessageButton
    Private saveFileCheck As CheckBoxControl2
    Private linkSourceCheck As CheckBoxControl2
    Private embedCheck As CheckBoxControl2
    Private organisedPathText As TextBoxControl
    Private dontAskAgainCheck As CheckBoxControl2
    Private previewImage As ImageBox
    Private sourcePathText As TextBoxControl
    Private infoLabel As TextLabel
    Private folderThumbCheck As CheckBoxControl2
    Private optionsPanel As ScrollHost
    Private sourcesPanel As ScrollHost
    Private headerControl As StaticStateControl
End Class
