<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class LibrarySelectForm
    Inherits ThemedUserControl

    Private lblInfo As TextLabel
    Private lblTitle As TextLabel
    Private btnAddLibrary As MessageButton
    Private btnOpen As MessageButton
    Private btnCancel As MessageButton
    Private chkPromptForLibrary As CheckBoxControl2
    Private libraryList As GridControlBase
    Private btnRemove As MessageButton

End Class
