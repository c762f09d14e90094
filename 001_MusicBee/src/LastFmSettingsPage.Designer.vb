<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class LastFmSettingsPage
    Inherits ActionHost

    Private extraOptionCheckBox As CheckBoxControl2
    Private showSpectrumCheckBox As CheckBoxControl2
    Private showRatingsCheckBox As CheckBoxControl2
    Private headerLabel As TextLabel
    Private customFontsCheckBox As CheckBoxControl2
    Private fieldsLabel As TextLabel
    Private showLoveCheckBox As CheckBoxControl2
    Private layoutOptionCheckBox As CheckBoxControl
    Private modernLayoutCheckBox As CheckBoxControl
    Private applyButton As MessageButton
    Private cancelButton As MessageButton
    Private okButton As MessageButton
    Private layoutDetailCheckBox As CheckBoxControl
    Private largeArtworkCheckBox As CheckBoxControl
    Private opacitySlider As SeekBar
    Private fontsLabel As TextLabel
    Private contrastLabel As TextLabel

End Class
