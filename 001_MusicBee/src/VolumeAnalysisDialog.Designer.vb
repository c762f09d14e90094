<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class VolumeAnalysisDialog
    Inherits ThemedUserControl

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            _fileChecker.StopWorker()
            If _isRunning Then
                _isRunning = False
                TaskbarIntegration.ScheduleProgressReset(False, False)
                BackgroundRunner.ajwj(_taskId)
            End If
        End If
        If disposing AndAlso _components IsNot Nothing Then _components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private _components As System.ComponentModel.IContainer
    Private _buttonCancel As MessageButton
    Private _buttonOK As MessageButton
    Private _iconList As ListLayoutControl
    Private _linkSelectAll As TextLabel
    Private _panelGradient As StaticStateControl
    Private _checkBoxMinimise As CheckBoxControl2
    Private _checkBoxAlbum As CheckBoxControl2
    Private _checkBoxTrack As CheckBoxControl2
    Private _trackBarVol As System.Windows.Forms.TrackBar
    Private _labelVolume As TextLabel
    Private _labelAnalysis As TextLabel
    Private _groupHeadTitle As TextLabel
    Private _labelInfo As TextLabel
    Private _checkBoxClip As CheckBoxControl2
    Private _errorProvider As System.Windows.Forms.ErrorProvider
    Private _checkBoxSelectAll As CheckBoxControl2
    Private _labelClipWarning As TextLabel
    Private _checkBoxAsOneAlbum As CheckBoxControl2
    Private _textBoxVolume As TextBoxControl
End Class
