<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TagOptionsPanel
    Inherits ActionHost

    Private SoundtrackFolderTextBox As TextBoxControl
    Private Label1 As TextLabel
    Private Label2 As TextLabel
    Private ArtistPicturesFolderTextBox As TextBoxControl
    Private Label3 As TextLabel
    Private Button1 As MessageButton
    Private Label4 As TextLabel
    Private ScanFilterList As ObjectListControl
    Private NamingRulesBox As CommandItem2
    Private Label5 As TextLabel
    Private Label6 As TextLabel
    Private EmbedArtworkCheckBox As CheckBoxControl2
    Private FolderThumbCheckBox As CheckBoxControl2
    Private Label7 As TextLabel
    Private ActionControl1 As StaticStateControl
    Private Button2 As MessageButton
    Private LyricsInFolderOption As CheckBoxControl
    Private LyricsEmbeddedOption As CheckBoxControl
    Private Label8 As TextLabel
    Private ActionControl2 As StaticStateControl
    Private ActionControl3 As StaticStateControl
    Private Label9 As TextLabel
    Private Label10 As TextLabel
    Private Id3VersionComboBox As ComboBoxControl
    Private ExcludeZeroRatingsCheckBox As CheckBoxControl2
    Private AutoCalcAlbumRatingsCheckBox As CheckBoxControl2
    Private WaveUnicodeCheckBox As CheckBoxControl2
    Private DisableHalfRatingsCheckBox As CheckBoxControl2
    Private StoreRatingsCheckBox As CheckBoxControl2
    Private Id3v1CheckBox As CheckBoxControl2
    Private Label11 As TextLabel
    Private PreserveTimestampCheckBox As CheckBoxControl2
    Private ActionControl4 As StaticStateControl
    Private Label12 As TextLabel
    Private LinkToOrganisedCopyCheckBox As CheckBoxControl2
    Private TagErrorProvider As ErrorProvider
    Private components As System.ComponentModel.IContainer
    Private Label13 As TextLabel
    Private Label14 As TextLabel
End Class
