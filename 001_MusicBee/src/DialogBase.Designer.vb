Partial Class DialogBase

    Private ReadOnly _scrollHost As ScrollHost
    Private ReadOnly _nameLabel As TextLabel
    Private ReadOnly _filterLabel As TextLabel
    Private ReadOnly _infoLabel As TextLabel
    Private ReadOnly _addButton As MessageButton
    Private ReadOnly _okButton As MessageButton
    Private ReadOnly _cancelButton As MessageButton

End Class
