Partial Friend NotInheritable Class CueSheetForm
    Inherits DialogFormBase

    Private ReadOnly infoLabel As TextLabel

    Private ReadOnly cueSheetTextBox As TextBoxControl

    Private ReadOnly okButton As MessageButton

    Private ReadOnly cancelButton As MessageButton

End Class
