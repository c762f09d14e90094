<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LibraryEditDialog
   Inherits ThemedUserControl

   'Required by the Windows Form Designer
   Private components As System.ComponentModel.IContainer

   Private FolderTextBox As TextBoxControl
   Private NameTextBox As TextBoxControl
   Private FolderLabel As TextLabel
   Private OkButton As MessageButton
   Private CancelDialogButton As MessageButton
   Private LibraryFileTextBox As TextBoxControl
   Private OpenExistingCheckBox As CheckBoxControl
   Private InputErrorProvider As System.Windows.Forms.ErrorProvider
   Private IndexSuffixLabel As TextLabel
   Private IndexTextBox As TextBoxControl
   Private IndexCheckBox As CheckBoxControl2
   Private ChooseFoldersButton As MessageButton
   Private FolderGrid As GridControlBase
   Private FoldersLabel As TextLabel
   Private CreateNewCheckBox As CheckBoxControl
End Class
