Partial Friend NotInheritable Class TagSelectionForm

    Private ReadOnly panelTags As ScrollHost
    Private ReadOnly artistCheckbox As CheckBoxControl2
    Private ReadOnly titleCheckbox As CheckBoxControl2
    Private ReadOnly albumCheckbox As CheckBoxControl2
    Private ReadOnly yearCheckbox As CheckBoxControl2
    Private ReadOnly genreCheckbox As CheckBoxControl2
    Private ReadOnly albumArtistCheckbox As CheckBoxControl2
    Private ReadOnly publisherCheckbox As CheckBoxControl2
    Private ReadOnly composerCheckbox As CheckBoxControl2
    Private ReadOnly trackNoCheckbox As CheckBoxControl2
    Private ReadOnly trackCountCheckbox As CheckBoxControl2
    Private ReadOnly discCountCheckbox As CheckBoxControl2
    Private ReadOnly discNoCheckbox As CheckBoxControl2
    Private ReadOnly artworkCheckbox As CheckBoxControl2
    Private ReadOnly hasLyricsCheckbox As CheckBoxControl2
    Private ReadOnly buttonSelect As MessageButton
    Private ReadOnly buttonOK As MessageButton
    Private ReadOnly buttonCancel As MessageButton
End Class
