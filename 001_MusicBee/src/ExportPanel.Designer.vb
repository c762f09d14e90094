<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class ExportPanel
	Inherits ThemedUserControl

	Private butOK As MessageButton

	Private butCancel As MessageButton

	Private chkAutoExport As CheckBoxControl2

	Private cboDisplayView As ComboBoxControl

	Private labDisplayView As TextLabel

	Private txtDescription As TextBoxControl

	Private lnkAbout As StaticStateControl

	Private chkShuffleActive As CheckBoxControl

	Private labInfo As TextLabel

	Private labDescription As TextLabel

	Private chkDetailsExport As CheckBoxControl

	Private txtName As TextBoxControl

	Private labName As TextLabel

End Class
