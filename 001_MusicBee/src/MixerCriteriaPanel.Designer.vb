<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend NotInheritable Class MixerCriteriaPanel
    Inherits ThemedUserControl

    Private okButton As MessageButton
    Private cancelButton As MessageButton
    Private titleLabel As TextLabel
    Private layoutLabel As TextLabel
    Private spacingLabel As TextLabel
    Private addCriteriaButton As MessageButton
    Private artistSpacingTextBox As TextBoxControl
    Private shuffleLabel As TextLabel
    Private reorderHintLabel As TextLabel
    Private shuffleCheckBox As CheckBoxControl
    Private keepOrderCheckBox As CheckBoxControl
    Private criteriaLabel As TextLabel
    Private layoutComboBox As ComboBoxControl
    Private headerLabel As TextLabel
    Private nameTextBox As TextBoxControl
    Private limitLabel As TextLabel
    Private globalRuleLabel As TextLabel
    Private parentForm As FormBase

End Class
