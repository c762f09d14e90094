Partial Friend NotInheritable Class CustomTagEditor

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        errorProvider.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly mainPanel As New Controls.Panel
    Private ReadOnly virtualTagsPanel As New Controls.Panel
    Private ReadOnly virtualTagsLabel As New Controls.Label
    Private ReadOnly formulaLabel As New Controls.Label
    Private ReadOnly id2Label As New Controls.Label
    Private ReadOnly headerLabel As New Controls.Label
    Private ReadOnly wmaLabel As New Controls.Label
    Private ReadOnly mpegLabel As New Controls.Label
    Private ReadOnly apeV2Label As New Controls.Label
    Private ReadOnly vorbisCommentsLabel As New Controls.Label
    Private ReadOnly id3Label As New Controls.Label
    Private ReadOnly idLabel As New Controls.Label
    Private ReadOnly tagsFieldsButton As New Controls.Button
    Private ReadOnly actionButton As New Controls.Button
    Private ReadOnly closeButton As New Controls.Button
    Private ReadOnly errorProvider As New ErrorProvider
End Class
