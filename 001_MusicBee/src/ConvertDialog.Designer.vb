<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class ConvertDialog
	Inherits ThemedUserControl

	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Me.updateChecker.StopWorker()
		If Me._isConverting Then
			Me._isConverting = False
			TaskbarIntegration.ScheduleProgressReset(False, False)
			BackgroundRunner.ajwj(Me.taskId)
		End If
		Me.RestoreDestination()
		If disposing AndAlso Me.components IsNot Nothing Then Me.components.Dispose()
		MyBase.Dispose(disposing)
	End Sub

	Private components As System.ComponentModel.IContainer

	Private convertButton As MessageButton

	Private cancelButton As MessageButton

	Private destinationTextBox As TextBoxControl

	Private folderLabel As TextLabel

	Private codecComboBox As ComboBoxControl

	Private settingsComboBox As ComboBoxControl

	Private fileList As ListLayoutControl

	Private errorProvider As System.Windows.Forms.ErrorProvider

	Private replayGainCheckBox As CheckBoxControl2

	Private replayGainPanel As ScrollHost

	Private albumGainOption As CheckBoxControl

	Private trackGainOption As CheckBoxControl

	Private updateTagsCheckBox As CheckBoxControl2

	Private toolTip As System.Windows.Forms.ToolTip

	Private templateLabel As TextLabel

	Private namingTemplateBox As CommandItem2

	Private useTemplateCheckBox As CheckBoxControl2

	Private outputPanel As ScrollHost

	Private artworkLabel As TextLabel

	Private embedArtworkOption As CheckBoxControl

	Private linkArtworkOption As CheckBoxControl

	Private minimiseCheckBox As CheckBoxControl2

	Private headerState As StaticStateControl

	Private replaceSourceOption As CheckBoxControl

	Private folderPanel As ScrollHost

	Private customFolderOption As CheckBoxControl

	Private sourceFolderOption As CheckBoxControl

	Private replaceWarningLabel As TextLabel

	Private modePanel As ScrollHost

	Private altModeOption As CheckBoxControl

	Private defaultModeOption As CheckBoxControl

	Private modeLabel As TextLabel

	Private resampleCheckBox As CheckBoxControl2

	Private addToInboxCheckBox As CheckBoxControl2

End Class
