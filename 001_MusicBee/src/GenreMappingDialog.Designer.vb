Partial Class GenreMappingDialog
    Private ReadOnly _errorsTextBox As TextBoxControl
    Private ReadOnly _sortName As CheckBoxControl
    Private ReadOnly _sortValue As CheckBoxControl
    Private ReadOnly _mappingsLabel As TextLabel
    Private ReadOnly TextArea As TextBoxControl
    Private ReadOnly _errorsLabel As TextLabel
    Private ReadOnly _btnOK As MessageButton
    Private ReadOnly _btnCancel As MessageButton
End Class
