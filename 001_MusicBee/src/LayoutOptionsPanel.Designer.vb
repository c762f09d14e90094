<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class LayoutOptionsPanel
    Inherits ActionHost

    Private _subtitleOptionCheck As CheckBoxControl2
    Private _subtitleFontPicker As FontPicker
    Private _subtitleTagCombo As ComboBoxControl
    Private _subtitleLabel As TextLabel
    Private _fontsLabel As TextLabel
    Private _secondaryFontPicker As FontPicker
    Private _secondaryTagCombo As ComboBoxControl
    Private _tagColumnLabel As TextLabel
    Private _fontColumnLabel As TextLabel
    Private _sizeColumnLabel As TextLabel
    Private _primaryFontPicker As FontPicker
    Private _alternateHeaderCheck As CheckBoxControl2
    Private _firstTracksSubCheck As CheckBoxControl2
    Private _hideFooterCheck As CheckBoxControl2
    Private _headerNoteLabel As TextLabel
    Private _headerPreviewButton As AttachedButton
    Private _optionOnRadio As CheckBoxControl
    Private _optionOffRadio As CheckBoxControl
    Private _trackLimitTextBox As TextBoxControl
    Private _trackLimitLabel As TextLabel
    Private _customFontsCheck As CheckBoxControl2
    Private _headerRowCheck As CheckBoxControl2
    Private _firstTracksOnlyCheck As CheckBoxControl2
    Private _trackLimitCheck As CheckBoxControl2
    Private _compactLayoutRadio As CheckBoxControl
    Private _fullLayoutRadio As CheckBoxControl
    Private _optionLabel As TextLabel
    Private _layoutLabel As TextLabel
    Private _groupTagCheck As CheckBoxControl2
    Private _extraTagsCheck As CheckBoxControl2
    Private _alternateOptionCheck As CheckBoxControl2
    Private _groupTagCombo As ComboBoxControl
    Private _modeCheck As CheckBoxControl2
    Private _trackOptionCheck As CheckBoxControl2
    Private _groupFontPicker As FontPicker
    Private _extraFontPicker As FontPicker
    Private _sortLabel As TextLabel
    Private _sortTagCombo As ComboBoxControl
    Private _mode1Radio As CheckBoxControl
    Private _mode2Radio As CheckBoxControl
    Private _mode3Radio As CheckBoxControl

End Class
