Partial Class TrackNumberDialog
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        _updateChecker.StopWorker()
        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly _scrollHost As ScrollHost
    Private ReadOnly _lblLeadingZeros2 As TextLabel
    Private ReadOnly _leadingZeros As TextBoxControl
    Private ReadOnly _autoPickNew As CheckBoxControl2
    Private ReadOnly _toolStrip As ThemedToolStrip
    Private ReadOnly _btnUp As StatefulToolStripButton
    Private ReadOnly _btnDown As ImageToolStripButton
    Private ReadOnly _fList As GridControlBase
    Private ReadOnly _columnSelect As GridControlBase.ListColumn
    Private ReadOnly _columnTrack As GridControlBase.ListColumn
    Private ReadOnly _columnTrackNo As GridControlBase.ListColumn
    Private ReadOnly _columnTrackCount As GridControlBase.ListColumn
    Private ReadOnly _startNum As TextBoxControl
    Private ReadOnly _startNumChecked As CheckBoxControl2
    Private ReadOnly _labelTracks As TextLabel
    Private ReadOnly _trkOfceNo As TextBoxControl
    Private ReadOnly _trkOfceAdd As CheckBoxControl2
    Private ReadOnly _autoPickLeadingZeros As CheckBoxControl2
    Private ReadOnly _btnOK As MessageButton
    Private ReadOnly _btnCancel As MessageButton
    Private ReadOnly _errorProvider As ErrorProvider
End Class
