<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend Class ExpandableSettingsPanel
    Inherits ActionHost

    Protected Overrides Sub Dispose(disposing As Boolean)
        If Me.layoutPanel IsNot Nothing Then
            Me.layoutPanel.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private dockPanel As ScrollHost
    Private dockBottomRadio As CheckBoxControl
    Private dockInPlaceRadio As CheckBoxControl
    Private headingLabel As TextLabel
    Private hideIconsCheck As CheckBoxControl2
    Private totalsPanel As ScrollHost
    Private hiddenCheck As CheckBoxControl2
    Private unsortedRadio As CheckBoxControl
    Private sortableRadio As CheckBoxControl
    Private showTotalsCheck As CheckBoxControl2
    Private wrapTextCheck As CheckBoxControl2
    Private autoSizeRadio As CheckBoxControl
    Private fixedSizeRadio As CheckBoxControl
    Private columnsLabel As TextLabel
    Private customFontsCheck As CheckBoxControl2
    Private dockEnabledCheck As CheckBoxControl2
    Private alignmentLabel As TextLabel
    Private alignLeftCheck As CheckBoxControl2
    Private showHeadersCheck As CheckBoxControl2
    Private highlightRulesButton As MessageButton
    Private dockRightRadio As CheckBoxControl
    Private clickToPlayCheck As CheckBoxControl2
    Private settingsToggleButton As MessageButton
    Private dockOffRadio As CheckBoxControl
End Class
