Partial Friend NotInheritable Class SearchReplaceForm
  Inherits FormBase

  Private ReadOnly OuterGrid As ScrollHost
  Private ReadOnly SearchLabel As TextLabel
  Private ReadOnly SearchBox As ComboBoxControl
  Private ReadOnly TagLabel As TextLabel
  Private ReadOnly TagCombo As ComboBoxControl
  Private ReadOnly ReplaceWithLabel As TextLabel
  Private ReadOnly ReplaceWithBox As ComboBoxControl
  Private ReadOnly fileNumberLabel As TextLabel
  Private ReadOnly NoteLabel As TextLabel
  Private ReadOnly replaceTagGrid As GridControlBase
  Private ReadOnly CaseSensitivityCb As CheckBoxControl2
  Private ReadOnly WholeWordCb As CheckBoxControl2
  Private ReadOnly NavreCb As CheckBoxControl2
  Private ReadOnly ApplyBt As MessageButton
  Private ReadOnly CancelBt As MessageButton

#Region "Dispose"
  Protected Overrides Sub Dispose(ByVal aIsDisposing As Boolean)
    Me.updateChecker.StopWorker()
    Me.fileErrorProvider.Dispose()
    MyBase.Dispose(aIsDisposing)
  End Sub
#End Region

End Class
