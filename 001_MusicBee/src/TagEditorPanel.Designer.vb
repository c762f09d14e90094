Partial Class TagEditorPanel
    Private ReadOnly _previousButton As New ImageBox()
    Private ReadOnly _nextButton As New ImageBox()
    Private ReadOnly _saveButton As New ImageBox()
    Private ReadOnly _menuButton As New ImageBox()
    Private ReadOnly _closeButton As New ImageBox()
    Private ReadOnly _editor As New TagEditorPanel2(PanelPlacement.ContentPane)
    Private ReadOnly _errorProvider As New ErrorProvider()

    Protected Overrides Sub Dispose(disposing As Boolean)
        Me._errorProvider.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
