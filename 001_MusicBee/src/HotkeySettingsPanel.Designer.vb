<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class HotkeySettingsPanel
	Inherits ActionHost

	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		KeyBindings.afyk(New KeyBindings.cbg(AddressOf sendHotkeyPressed))

		If disposing AndAlso Me.components IsNot Nothing Then Me.components.Dispose()

		MyBase.Dispose(disposing)
	End Sub

	Private labelHotkeysAssign As AttachedButton
	Private comboBoxPreviousTrack As ComboBoxControl
	Private labelHotkeysPreviousTrack As AttachedButton
	Private labelHotkeysNextTrack As AttachedButton
	Private comboBoxNextTrack As ComboBoxControl
	Private groupBoxHotkeys As StaticStateControl
	Private labelHotkeysTitle As TextLabel
	Private checkBoxHotkeysGlobal As CheckBoxControl2
	Private textBoxKeys As TextBoxControl
	Private listKeys As GridControlBase
	Private labelHotkeysAvailable As TextLabel
	Private buttonHotkeysDelete As MessageButton
	Private buttonHotkeysAssign As MessageButton
	Private labelHotkeysKey As TextLabel
	Private labelHotkeysHeader As TextLabel
	Private groupBoxMouseButtons As StaticStateControl
	Private component1 As ErrorProvider
	Private components As System.ComponentModel.IContainer
	Private searchBoxHotkeysAvailable As TextBoxControl

End Class
