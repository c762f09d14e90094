<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FontSettingsPanel2
    Inherits ActionHost

    Private lblTagField As TextLabel
    Private lblFont As TextLabel
    Private chkCustomFonts As CheckBoxControl2

End Class
