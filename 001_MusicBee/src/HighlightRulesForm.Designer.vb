Partial Class HighlightRulesForm
    Inherits DialogFormBase

    Private ReadOnly _activeHeader As TextLabel
    Private ReadOnly _orderHeader As TextLabel
    Private ReadOnly _nameHeader As TextLabel
    Private ReadOnly _criteriaHeader As TextLabel
    Private ReadOnly _iconHeader As TextLabel
    Private ReadOnly _colorHeader As TextLabel
    Private ReadOnly _exclusiveHeader As TextLabel
    Private ReadOnly _titleLabel As TextLabel
    Private ReadOnly _scrollHost As ScrollHost
    Private ReadOnly _maxHighlightsLabel As TextLabel
    Private ReadOnly _maxHighlightsBox As TextBoxControl
    Private ReadOnly _okButton As MessageButton
    Private ReadOnly _cancelButton As MessageButton
    Private ReadOnly _iconMenu As PlacedContextMenu
End Class
