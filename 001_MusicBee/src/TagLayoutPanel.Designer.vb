Partial Class TagLayoutPanel
    Inherits ThemedUserControl

    Private ReadOnly showPanelCheckBox As CheckBoxControl2

    Private ReadOnly tagsLabel As TextLabel

    Private ReadOnly customFontsCheckBox As CheckBoxControl2

    Private ReadOnly lineTagCombos As ComboBoxControl()

    Private ReadOnly lineFontPickers As FontPicker()

    Private ReadOnly titleLabel As TextLabel

    Private ReadOnly titleTagCombo As ComboBoxControl

    Private ReadOnly panelFontPicker As FontPicker

    Private ReadOnly groupByLabel As TextLabel

    Private ReadOnly groupByCombo As ComboBoxControl

    Private ReadOnly footerTagCombos As ComboBoxControl()

    Private ReadOnly artistFontPicker As FontPicker

    Private ReadOnly albumFontPicker As FontPicker

    Private ReadOnly limitLinesCheckBox As CheckBoxControl2

    Private ReadOnly lineCountOptions As CheckBoxControl()

    Private ReadOnly plainArtistCheckBox As CheckBoxControl2

    Private ReadOnly plainAlbumCheckBox As CheckBoxControl2

    Private ReadOnly allowExpansionCheckBox As CheckBoxControl2

    Private ReadOnly sortByArtistOption As CheckBoxControl

    Private ReadOnly sortByAlbumArtistOption As CheckBoxControl

    Private ReadOnly groupHeadersCheckBox As CheckBoxControl2

End Class
