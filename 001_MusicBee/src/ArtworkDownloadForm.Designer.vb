<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class ArtworkDownloadForm
    Inherits ThemedUserControl

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        StopSearch()
        Task.Factory.StartNew(Sub() FileServices.FileServices.FileSearch.yra(_tempFolder, True))
        MyBase.Dispose(disposing)
    End Sub

    Private executeButton As MessageButton
    Private cancelButton As MessageButton
    Private sourceLabel As TextLabel
    Private albumRadio As CheckBoxControl
    Private soundtracksOnlyCheckBox As CheckBoxControl2
    Private movieRadio As CheckBoxControl
    Private artistRadio As CheckBoxControl
    Private instructionsLabel As TextLabel
    Private resultsList As ListLayoutControl
    Private selectAllCheckBox As CheckBoxControl2
    Private editHintLabel As TextLabel
    Private editTextBox As TextBoxControl
    Private previewCheckBox As CheckBoxControl2
    Private infoLabel As TextLabel
    Private imagePanel As ScrollHost
    Private selectionMarker As StaticStateControl
    Private artistTypesLabel As TextLabel
    Private applyButton As MessageButton
    Private recordLabelCheckBox As CheckBoxControl2
    Private albumArtistCheckBox As CheckBoxControl2
    Private artistCheckBox As CheckBoxControl2
End Class
