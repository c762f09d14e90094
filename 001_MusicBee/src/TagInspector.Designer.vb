<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class TagInspector
    Inherits ThemedUserControl

    Private components As System.ComponentModel.IContainer

    Private okButton As MessageButton
    Private cancelButton As MessageButton

    Private tagGrid As GridControlBase
    Private addButton As MessageButton
    Private removeButton As MessageButton
    Private editButton As MessageButton
    Private toolTip1 As ToolTip

    Private formatLabel As TextLabel
    Private id3v2Option As CheckBoxControl
    Private primaryTagOption As CheckBoxControl

    Private tagTypeLabel As TextLabel
    Private apeTagOption As CheckBoxControl

    Private moveUpButton As MessageButton
    Private moveDownButton As MessageButton

End Class
