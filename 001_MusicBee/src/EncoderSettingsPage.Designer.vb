<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class EncoderSettingsPage
    Inherits ActionHost

    Private priorityComboBox As ComboBoxControl
    Private threadCountLabel As TextLabel
    Private threadCountTextBox As TextBoxControl
    Private priorityLabel As TextLabel
    Private encodersLabel As TextLabel
    Private dividerControl As StaticStateControl
    Private encoderScrollHost As ScrollHost
    Private inputErrorProvider As ErrorProvider
    Private components As System.ComponentModel.IContainer

End Class
