<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DevicePanel
    Inherits ActionHost

    Private activateButton As MessageButton
    Private addButton As MessageButton
    Private editButton As MessageButton
    Private removeButton As MessageButton
    Private headerLabel As TextLabel
    Private deviceList As ObjectListControl
    Private noteLabel As TextLabel
    Private staticState As StaticStateControl
    Private wifiTransferCheckBox As CheckBoxControl2

End Class
