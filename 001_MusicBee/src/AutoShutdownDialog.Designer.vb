<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class AutoShutdownDialog
    Inherits ThemedUserControl

    Private okBtn As MessageButton
    Private cancelBtn As MessageButton
    Private _elmitb As TextBoxControl
    Private _triggerCombo As ComboBoxControl
    Private _doccbx As ComboBoxControl
    Private _dot As TextLabel
    Private _elmilbl As TextLabel
    Private _infoLabel As TextLabel
    Private _elmiudn As TextBoxControl
    Private _fvcbx As CheckBoxControl2

End Class
