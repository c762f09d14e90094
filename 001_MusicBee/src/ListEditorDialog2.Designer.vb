Partial Class ListEditorDialog2
    Inherits FormBase

    Private ReadOnly speakerPanel As ScrollHost
    Private ReadOnly speakerLabel As TextLabel
    Private ReadOnly testButton As AttachedButton
    Private ReadOnly resetButton As MessageButton
    Private ReadOnly channelLabel As TextLabel
    Private ReadOnly outputLabel As TextLabel
    Private ReadOnly optionsPanel As ScrollHost
    Private ReadOnly asioDsdLabel As TextLabel
    Private ReadOnly asioDsdCombo As ComboBoxControl
    Private ReadOnly okButton As MessageButton
    Private ReadOnly cancelButton As MessageButton
End Class
