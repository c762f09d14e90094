<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class GroupingOptionsPanel
    Inherits ActionHost

    Private _chkSortOption As CheckBoxControl
    Private _chkDefaultGrouping As CheckBoxControl
    Private _lblSortHeading As TextLabel
    Private _lblGroupingHeading As TextLabel
    Private _sepSort As StaticStateControl
    Private _cboArtistGrouping As ComboBoxControl
    Private _lblArtistGrouping As TextLabel
    Private _btnGroupingHelp As AttachedButton
    Private _txtGroupingTag As TextBoxControl
    Private _chkGroupingTag As CheckBoxControl2
    Private _lblGroupingField1 As TextLabel
    Private _lblGroupingField2 As TextLabel
    Private _lblPrefixes As TextLabel
    Private _cboGroupingField2 As ComboBoxControl
    Private _cboGroupingField1 As ComboBoxControl
    Private _sepGrouping As StaticStateControl
    Private _lblPrefixFields As TextLabel
    Private _lblSortAs As TextLabel
    Private _lblNote As TextLabel
    Private _txtIgnorePrefixes As TextBoxControl
    Private _chkIgnorePrefixes As CheckBoxControl2
    Private _chkUseSortAsTags As CheckBoxControl2
    Private _btnSortAsFields As MessageButton
    Private _lstPrefixFields As ComboBoxControl

End Class
