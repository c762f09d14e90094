<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class AutoTagDialog
    Inherits ThemedUserControl

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        _isDisposed = True
        _fileChecker.StopWorker()
        If _isRunning Then
            _isRunning = False
            TaskbarIntegration.ScheduleProgressReset(False, False)
            BackgroundRunner.CancelTask(_taskId)
        End If
        If inputErrorProvider IsNot Nothing Then
            inputErrorProvider.Dispose()
        End If
        If tagToolTip IsNot Nothing Then
            tagToolTip.Dispose()
        End If
        If _lookupCache IsNot Nothing Then
            For Each lookup As CachedLookup In _lookupCache.Values
                lookup.DeleteTempFile()
            Next
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private startButton As MessageButton
    Private cancelButton As MessageButton
    Private statusLabel As TextLabel
    Private trackList As GridControlBase
    Private autoMinimiseCheckBox As CheckBoxControl2
    Private components As System.ComponentModel.IContainer
    Private identifyTrackCheckBox As CheckBoxControl2
    Private updateFieldsLabel As TextLabel
    Private missingOnlyCheckBox As CheckBoxControl2
    Private tagFieldsButton As AttachedButton
    Private minPictureSizeCheckBox As CheckBoxControl2
    Private minPictureSizeTextBox As TextBoxControl
    Private manualLyricsSearchCheckBox As CheckBoxControl2
    Private templateLabel As TextLabel
    Private templateBox As CommandItem2
    Private stateControl As StaticStateControl
    Private releaseTypeRestrictCheckBox As CheckBoxControl2
    Private releaseTypeAlbumCheckBox As CheckBoxControl2
    Private releaseTypeLiveCheckBox As CheckBoxControl2
    Private releaseTypeRemixCheckBox As CheckBoxControl2
    Private releaseTypeCompilationCheckBox As CheckBoxControl2
    Private multiGenreCheckBox As CheckBoxControl2
    Private multiGenreCountTextBox As TextBoxControl
    Private genreCountLabel As TextLabel
    Private tagToolTip As System.Windows.Forms.ToolTip
    Private inputErrorProvider As System.Windows.Forms.ErrorProvider
End Class
