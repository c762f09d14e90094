<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class SubscriptionEditForm
    Inherits ThemedUserControl

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If (Me.runningAnalysis IsNot Nothing AndAlso Me.runningAnalysis.IsAlive) Then
            Me.runningAnalysis.Abort()
            Me.runningAnalysis = Nothing
        End If
        If disposing AndAlso Me.components IsNot Nothing Then Me.components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Private okButton As MessageButton

    Private cancelButton As MessageButton

    Private linkText As TextLabel

    Private linkLabel As TextBoxControl

    Private descriptionBox As TextBoxControl

    Private titleText As TextLabel

    Private titleLabel As TextBoxControl

    Private artistText As TextLabel

    Private downloadText As TextLabel

    Private autoDownload As CheckBoxControl2

    Private downloadPolicyChoice As ComboBoxControl

    Private episodesChoice As ComboBoxControl

    Private limitText As TextLabel

    Private toolTipProvider As ToolTip

    Private linkErrorProvider As ErrorProvider

    Private groupHelp As TextLabel

    Private analyzingLabel As TextLabel

    Private customDownloadFolder As CheckBoxControl2

    Private downloadFolder As TextBoxControl

    Private artistLabel As TextBoxControl

    Private customArtistIsChecked As CheckBoxControl2

    Private websiteText As TextLabel

    Private websiteUrl As TextBoxControl

    Private groupText As TextLabel

    Private groupChoice As ComboBoxControl

    Private lookupKeyBox As TextBoxControl

    Private lookupKeyText As TextLabel

    Private lookupNameBox As TextBoxControl

    Private descriptionText As TextLabel

    Private archiveCheck As CheckBoxControl2

End Class
