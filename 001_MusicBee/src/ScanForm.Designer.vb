<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ScanForm
    Inherits ThemedUserControl

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Me.CancelScan()
        MyBase.Dispose(disposing)
    End Sub

    Private btnOK As MessageButton
    Private btnCancel As MessageButton
    Private lblHeader As TextLabel
    Private lvFolders As GridControlBase
    Private btnBrowse As MessageButton
    Private lblStatus As TextLabel
    Private chkAdd As CheckBoxControl
    Private chkInbox As CheckBoxControl
    Private lblControl As TextLabel
    Private chkExpandPlaylists As CheckBoxControl2
    Private pnlOptions As StaticStateControl
    Private chkMinimise As CheckBoxControl2
    Private chkSpecific As CheckBoxControl2
    Private btnFileTypes As MessageButton
    Private chkSymbolic As CheckBoxControl2
    Private chkImportVideo As CheckBoxControl2
    Private chkListHeader As CheckBoxControl2

End Class
