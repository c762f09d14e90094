Partial Friend NotInheritable Class SortAsForm
    Private ReadOnly tagSelector As ComboBoxControl
    Private ReadOnly sortLabel As TextLabel
    Private ReadOnly mainControl As PairGridEditor
    Private ReadOnly okButton As MessageButton
    Private ReadOnly addVariables As MessageButton

    Protected Overrides Sub Dispose(disposing As Boolean)
        mainControl.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
