Partial Friend NotInheritable Class TagLookupDialog
    Inherits FormBase

    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            tagErrorProvider.Dispose()
            MyBase.Dispose(disposing)
        Catch ex As Exception
        End Try
    End Sub

    Private ReadOnly mainToolStrip As ThemedToolStrip
    Private ReadOnly refreshButton As ToolStripButton
    Private ReadOnly lookupButton As ToolStripButton
    Private ReadOnly editButton As ToolStripButton
    Private ReadOnly autoTagButton As ToolStripSplitButton
    Private ReadOnly dockButton As ToolStripButton
    Private ReadOnly statusControl As StaticStateControl
    Private ReadOnly editorPanel As TagEditorPanel2
    Private ReadOnly contentHost As Control
    Private ReadOnly tagErrorProvider As ErrorProvider
    Private ReadOnly nextButton As MessageButton
    Private ReadOnly previousButton As MessageButton
    Private ReadOnly closeButton As MessageButton
    Private ReadOnly saveButton As MessageButton

End Class
