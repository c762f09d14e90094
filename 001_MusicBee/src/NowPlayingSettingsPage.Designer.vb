<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class NowPlayingSettingsPage
    Inherits ThemedUserControl

    Protected Overrides Sub Dispose(disp As Boolean)
        elementFontSmall.Dispose()
        elementFont.Dispose()
        elementFontBig.Dispose()
        MyBase.Dispose(disp)
    End Sub

    Private btnOK As MessageButton
    Private btnCancel As MessageButton
    Private Label1 As TextLabel
    Private Label2 As TextLabel
    Private Label3 As TextLabel
    Private Label4 As TextLabel
    Private cboLine2 As ComboBoxControl
    Private cboLine3 As ComboBoxControl
    Private cboLine1 As ComboBoxControl
    Private fontPicker2 As FontPicker
    Private fontPicker4 As FontPicker
    Private fontPicker3 As FontPicker
    Private chkCustomFonts As CheckBoxControl2
    Private fontPicker1 As FontPicker
    Private Label5 As TextLabel
    Private DurationTag As AttachedButton
    Private txtWidth As TextBoxControl
    Private Label6 As TextLabel
    Private txtHeight As TextBoxControl
    Private Label7 As TextLabel
    Private chkFixedSize As CheckBoxControl2
    Private fontPicker5 As FontPicker
    Private Label8 As TextLabel
    Private cboLine4 As ComboBoxControl
    Private fontPicker6 As FontPicker
    Private chkShowFormat As CheckBoxControl2
    Private chkShowLove As CheckBoxControl2
    Private chkShowRating As CheckBoxControl2
    Private sldOpacity As SeekBar
    Private lblOpaque As TextLabel
    Private lblTransparent As TextLabel
    Private chkShowPosition As CheckBoxControl2
    Private StaticState1 As StaticStateControl
    Private lblSeconds2 As TextLabel
    Private txtAtEndDuration As TextBoxControl
    Private lblAtEndCaption As TextLabel
    Private lblSeconds1 As TextLabel
    Private txtDuration As TextBoxControl
    Private lblDurationCaption As TextLabel
    Private chkInactiveOnly As CheckBoxControl2
    Private lblHeading As TextLabel
    Private chkMediaKey As CheckBoxControl2

End Class
