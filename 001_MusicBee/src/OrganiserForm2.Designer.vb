<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class OrganiserForm2
    Inherits ThemedUserControl

    Protected Overrides Sub Dispose(disposing As Boolean)
        If IsOrganising Then
            IsOrganising = False
            TaskbarIntegration.ScheduleProgressReset(False, False)
            BackgroundRunner.EndTask(taskIDReportProgress)
        End If
        refreshTimer.Dispose()
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Private btnYes As MessageButton
    Private btnOk As MessageButton
    Private btnCancel As MessageButton
    Private chkCleanupFolders As CheckBoxControl2
    Private lblDuplicates As TextLabel
    Private chkSkipMissingTags As CheckBoxControl2
    Private FilesGridView As ListLayoutControl
    Private chkMinimise As CheckBoxControl2
    Private chkAddToLibrary As CheckBoxControl2
    Private btnKeyMappings As MessageButton
    Private chkOverwrite As CheckBoxControl2
    Private lblPresets As TextLabel
    Private cboPresets As ComboBoxControl
    Private chkRename As CheckBoxControl2
    Private chkToFolder As CheckBoxControl2
    Private lblSourceHeader As TextLabel
    Private lblTemplateHeader As TextLabel
    Private btnAddRule As MessageButton
    Private lblInfo As TextLabel
    Private errFolderName As System.Windows.Forms.ErrorProvider
    Private btnEditPresets As HoverButton
    Private chkMovePdf As CheckBoxControl2
End Class
