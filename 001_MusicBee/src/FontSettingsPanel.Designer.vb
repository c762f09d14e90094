<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FontSettingsPanel
    Inherits ActionHost

    Private lblTitle As TextLabel
    Private lblProviderExample As TextLabel
    Private title As FontPicker
    Private itOnlyTheseFields As CheckBoxControl2

End Class
