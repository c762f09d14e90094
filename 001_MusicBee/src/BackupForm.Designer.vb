<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class BackupForm
    Inherits ThemedUserControl

    Private btnStartBackup As MessageButton
    Private btnCancel As MessageButton
    Private lblSourceHeading As TextLabel
    Private lblBackupHeading As TextLabel
    Private chkAutoMinimise As CheckBoxControl2
    Private lblStatus As TextLabel
    Private lblInformation As TextLabel

End Class
