<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class OutputSettingsPanel
    Inherits ActionHost

    Private importInputPluginButton As MessageButton
    Private soundFontButton As MessageButton
    Private inputPluginList As GridControlBase
    Private headingLabel1 As TextLabel
    Private divider1 As StaticStateControl
    Private internalPlayerRadio As CheckBoxControl
    Private externalPlayerTextBox As TextBoxControl
    Private externalPlayerRadio As CheckBoxControl
    Private headingLabel2 As TextLabel
    Private divider2 As StaticStateControl
    Private fadeInCheckBox As CheckBoxControl2
    Private crossfadeDurationTextBox As TextBoxControl
    Private addSilenceTextBox As TextBoxControl
    Private addSilenceSecondsLabel As TextLabel
    Private trimSilenceCheckBox As CheckBoxControl2
    Private addSilenceCheckBox As CheckBoxControl2
    Private audioOptionCheckBox As CheckBoxControl2
    Private crossfadeSkippedCheckBox As CheckBoxControl2
    Private crossfadeExcludeAlbumsCheckBox As CheckBoxControl2
    Private replayGainCheckBox As CheckBoxControl2
    Private normaliseStreamCheckBox As CheckBoxControl2
    Private equalizerButton As MessageButton
    Private fadePlayerControlsCheckBox As CheckBoxControl2
    Private crossfadeSecondsLabel As TextLabel
    Private crossfadeCheckBox As CheckBoxControl2
    Private headingLabel3 As TextLabel
    Private divider3 As StaticStateControl
    Private outputTypeCombo As ComboBoxControl
    Private configureOutputButton As MessageButton
    Private infoLabel1 As TextLabel
    Private resampleRateCombo As ComboBoxControl
    Private upmixCheckBox As CheckBoxControl2
    Private ds32BitCheckBox As CheckBoxControl2
    Private resampleCheckBox As CheckBoxControl2
    Private bufferCheckBox As CheckBoxControl2
    Private outputDeviceCombo As ComboBoxControl
    Private infoLabel2 As TextLabel
    Private contentScrollHost As ScrollHost
    Private startupMode2Radio As CheckBoxControl
    Private startupMode1Radio As CheckBoxControl
    Private startupMode0Radio As CheckBoxControl
    Private infoLabel3 As TextLabel
    Private headingLabel4 As TextLabel
    Private divider4 As StaticStateControl
    Private outputErrorProvider As ErrorProvider
    Private components As System.ComponentModel.IContainer
    Private bufferLabel As TextLabel
    Private bufferSlider As SeekBar
    Private wasapiOptionCheckBox As CheckBoxControl2
    Private bufferOptionCheckBox As CheckBoxControl2
    Private fadeInTextBox As TextBoxControl
    Private fadeInSecondsLabel As TextLabel
    Private playerOptionCheckBox As CheckBoxControl2
    Private resampleDownCheckBox As CheckBoxControl2

End Class
