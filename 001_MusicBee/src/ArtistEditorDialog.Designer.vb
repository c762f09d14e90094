Partial Friend NotInheritable Class ArtistEditorDialog
    Inherits FormBase

#Region "Disposal"
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If _suggestThread IsNot Nothing AndAlso _suggestThread.IsAlive Then
            _suggestThread.Abort()
            _suggestThread = Nothing
        End If
        If _pairEditor IsNot Nothing Then _pairEditor.Dispose()
        MyBase.Dispose(disposing)
    End Sub
#End Region

#Region "Controls"
    Private ReadOnly _scrollHost As ScrollHost
    Private ReadOnly _headingLabel As TextLabel
    Private ReadOnly _textBox As TextBoxControl
    Private ReadOnly _suggestGenresButton As MessageButton
    Private ReadOnly _extraButton As MessageButton
    Private ReadOnly _instrumentRolesWarning As TextLabel
    Private ReadOnly _roleSeparatorLabel As TextLabel
    Private ReadOnly _okButton As MessageButton
    Private ReadOnly _cancelButton As MessageButton
#End Region
End Class
