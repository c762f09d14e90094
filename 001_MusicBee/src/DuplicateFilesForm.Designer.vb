<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class DuplicateFilesForm
    Inherits ThemedUserControl

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If menuComparisonTags IsNot Nothing Then
            menuComparisonTags.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private btnNext As MessageButton
    Private btnCancel As MessageButton
    Private lbIncludeTitle As TextLabel
    Private listInclude As GridControlBase
    Private excludeTitle As TextLabel
    Private listExclude As GridControlBase
    Private lbIncludeHint As TextLabel
    Private cbHideDups As CheckBoxControl
    Private btnUnexclude As MessageButton
    Private cbDeleteDups As CheckBoxControl
    Private lineSeparator As StaticStateControl
    Private cbArwa As CheckBoxControl
    Private lbDupsAction As TextLabel
    Private pnlOptions As ScrollHost
    Private lbNoDuplicates As TextLabel
    Private lbNoExcluded As TextLabel
    Private lbText As TextLabel
    Private cbSaveDupsToPlaylist As CheckBoxControl
    Private cbCheckAllExcluded As CheckBoxControl2
    Private cbCheckAllIncluded As CheckBoxControl2
End Class
