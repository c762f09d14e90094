<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class EqualiserForm
    Inherits ThemedUserControl

    Protected Overrides Sub Dispose(disposing As Boolean)
        RemoveHandler PlaybackService.DspStateChanged, AddressOf ReleaseDspResources
        MyBase.Dispose(disposing)
    End Sub

    Private txtPreamp As TrackBar
    Private chkEqualiser As CheckBoxControl2
    Private lblDspPreAmp As TextLabel
    Private lblDspLabel1 As TextLabel
    Private lblDspLabel2 As TextLabel
    Private EqualiserArea As StaticStateControl
    Private lblDspBalance As TextLabel
    Private txtBalance As TrackBar
    Private lblDspLabel3 As TextLabel
    Private lblDspLabel4 As TextLabel
    Private BalanceArea As StaticStateControl
    Private DspPreset As ComboBoxControl
    Private btnDspPresetSave As MessageButton
    Private btnDspPresetReset As MessageButton
    Private gbDspFxList As GridControlBase
    Private DspFxToolStrip As ThemedToolStrip
    Private btnDspFxUp As StatefulToolStripButton
    Private btnDspFxDown As ImageToolStripButton
    Private btnDspFxAdd As MessageButton
    Private lblDspLabel5 As TextLabel
    Private lblDspLabel6 As TextLabel
    Private chk15Bands As CheckBoxControl
    Private chk10Bands As CheckBoxControl

End Class
