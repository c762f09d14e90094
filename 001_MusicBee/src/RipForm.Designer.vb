<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class RipForm
    Inherits ThemedUserControl

    Protected Overrides Sub Dispose(disposing As Boolean)
        StopThreads()
        MyBase.Dispose(disposing)
    End Sub

    Private trackGrid As GridControlBase
    Private startButton As MessageButton
    Private closeButton As MessageButton
    Private driveLabel As TextLabel
    Private driveComboBox As ComboBoxControl
    Private noDiscLabel As TextLabel
    Private artworkBox As ImageBox
    Private albumTextBox As TextBoxControl
    Private albumLabel As TextLabel
    Private albumArtistTextBox As TextBoxControl
    Private albumArtistLabel As TextLabel
    Private yearTextBox As TextBoxControl
    Private yearLabel As TextLabel
    Private discCountTextBox As TextBoxControl
    Private discOfLabel As TextLabel
    Private discNumberTextBox As TextBoxControl
    Private discNumberLabel As TextLabel
    Private genreTextBox As TextBoxControl
    Private genreLabel As TextLabel
    Private ejectCheckBox As CheckBoxControl2
    Private driveSettingsButton As MessageButton
    Private perTrackOption As CheckBoxControl
    Private perDiscOption As CheckBoxControl
    Private outputLabel As TextLabel
    Private statusLabel As TextLabel
    Private composerTextBox As TextBoxControl
    Private composerLabel As TextLabel
    Private minimiseCheckBox As CheckBoxControl2
    Private divider As StaticStateControl
    Private playSoundCheckBox As CheckBoxControl2
    Private whenDoneLabel As TextLabel
    Private encodeSelectedButton As MessageButton
    Private hdcdCheckBox As CheckBoxControl2
    Private selectAllCheckBox As CheckBoxControl2
    Private publisherTextBox As TextBoxControl
    Private publisherLabel As TextLabel
End Class
