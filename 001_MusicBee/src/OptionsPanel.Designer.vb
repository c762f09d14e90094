<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class OptionsPanel
    Inherits ActionHost

    Private promptRemoveDeadLinksCheckBox As CheckBoxControl2
    Private promptWarnMissingTagsCheckBox As CheckBoxControl2
    Private allowPermDeleteFromPlaylistCheckBox As CheckBoxControl2
    Private permanentDeleteCheckBox As CheckBoxControl2
    Private promptForPasteTagsCheckBox As CheckBoxControl2
    Private promptDeleteFromPlaylistCheckBox As CheckBoxControl2
    Private promptForPictureSaveCheckBox As CheckBoxControl2
    Private otherConfirmationCheckBox As CheckBoxControl2
    Private headingLabel3 As TextLabel
    Private staticControl1 As StaticStateControl
    Private minimiseToComboBox As ComboBoxControl
    Private associateFileTypesCheckBox As CheckBoxControl2
    Private changeIconButton As MessageButton
    Private clearAllButton As MessageButton
    Private appIconPictureBox As PictureBox
    Private selectAllButton As MessageButton
    Private languageRestartLabel As TextLabel
    Private fileTypeList As ObjectListControl
    Private startMinimisedCheckBox As CheckBoxControl2
    Private headingLabel2 As TextLabel
    Private staticControl2 As StaticStateControl
    Private trayDoubleClickComboBox As ComboBoxControl
    Private languageComboBox As ComboBoxControl
    Private label1 As TextLabel
    Private label2 As TextLabel
    Private traySingleClickComboBox As ComboBoxControl
    Private checkForUpdatesCheckBox As CheckBoxControl2
    Private label3 As TextLabel
    Private headingLabel1 As TextLabel
    Private staticControl3 As StaticStateControl
    Private showSplashScreenCheckBox As CheckBoxControl2
    Private alwaysShowTrayIconCheckBox As CheckBoxControl2
    Private iconErrorProvider As ErrorProvider
    Private components As System.ComponentModel.IContainer
    Private promptMoveFilesCheckBox As CheckBoxControl2
    Private mouseSpeedComboBox As ComboBoxControl
    Private captionLabel2 As TextLabel
    Private checkDuplicatesCheckBox As CheckBoxControl2
    Private captionLabel1 As TextLabel
    Private promptShutdownCheckBox As CheckBoxControl2
End Class
