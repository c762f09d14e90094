<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend NotInheritable Class LibraryImportForm

    Private chooseFoldersButton As MessageButton
    Private folderGrid As GridControlBase
    Private foldersLabel As TextLabel
    Private importButton As MessageButton
    Private wmpCheckBox As CheckBoxControl
    Private iTunesCheckBox As CheckBoxControl
    Private foldersCheckBox As CheckBoxControl
    Private statusLabel As TextLabel
    Private introLabel As TextLabel
    Private monitorFoldersCheckBox As CheckBoxControl2
    Private hintLabel As TextLabel
    Private skipImportCheckBox As CheckBoxControl
    Private iTunesPathTextBox As TextBoxControl
End Class
