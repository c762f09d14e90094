<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class RipSettingsForm
    Inherits ThemedUserControl

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer
    Private searchArtworkCheckBox As CheckBoxControl2
    Private albumTemplateBox As CommandItem2
    Private trackTemplateBox As CommandItem2
    Private encoderComboBox As ComboBoxControl
    Private encodingPresetComboBox As ComboBoxControl
    Private encodingPresetLabel As TextLabel
    Private volumeLevelingCheckBox As CheckBoxControl2
    Private encoderLabel As TextLabel
    Private destinationFolderTextBox As TextBoxControl
    Private addToLabel As TextLabel
    Private errorProvider As System.Windows.Forms.ErrorProvider
    Private noteLabel1 As TextLabel
    Private noteLabel2 As TextLabel
    Private readOffsetLabel As TextLabel
    Private driveComboBox As ComboBoxControl
    Private readOffsetTextBox As TextBoxControl
    Private titleLabel As TextLabel
    Private statusControl As StaticStateControl
    Private burstReadOption As CheckBoxControl
    Private secureReadOption As CheckBoxControl
    Private scrollHost As ScrollHost
    Private accurateRipCheckBox As CheckBoxControl2
    Private accurateRipSubOptionCheckBox As CheckBoxControl2
    Private lookupOffsetButton As MessageButton
    Private c2ErrorsCheckBox As CheckBoxControl2
    Private autoRipCheckBox As CheckBoxControl2
    Private soundFileTextBox As TextBoxControl
    Private soundFileLabel As TextLabel
    Private readLimitComboBox As ComboBoxControl
    Private readLimitLabel As TextLabel
    Private refreshButton As MessageButton
    Private addToLibraryOption As CheckBoxControl
    Private addToInboxOption As CheckBoxControl
    Private preGapLabel As TextLabel
    Private preGapHost As ScrollHost
    Private removePreGapOption As CheckBoxControl
    Private appendPreGapOption As CheckBoxControl
End Class
