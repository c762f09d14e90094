<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class StationListForm
    Inherits ThemedUserControl

    Private buttonOK As MessageButton
    Private buttonCancel As MessageButton
    Private grid As ObjectListControl
    Private buttonsDelete As MessageButton
    Private labelTitle As TextLabel
    Private moveUpButton As MessageButton
    Private moveDownButton As MessageButton

End Class
