<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ArtworkSourcesPanel
    Inherits ActionHost

    Private ArtworkSizeTextBox As TextBoxControl
    Private AutoSizeOption As CheckBoxControl
    Private FixedSizeOption As CheckBoxControl
    Private Label1 As TextLabel
    Private LinkLayoutComboBox As ComboBoxControl
    Private LinksLabel As TextLabel
    Private Button1 As MessageButton
    Private SaveButton As MessageButton
    Private CancelActionButton As MessageButton
    Private Button2 As MessageButton
    Private Label2 As TextLabel
    Private StandardLinksOption As CheckBoxControl
    Private CompactLinksOption As CheckBoxControl
    Private Label3 As TextLabel
    Private RotateArtistPicturesCheckBox As CheckBoxControl2
    Private ArtistGoogleSearchCheckBox As CheckBoxControl2
    Private ShowLinkIconsCheckBox As CheckBoxControl2
End Class
