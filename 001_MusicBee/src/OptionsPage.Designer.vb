<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class OptionsPage
    Inherits ActionHost

    Private _taskbarHeading As TextLabel
    Private _taskbarSeparator As StaticStateControl
    Private _buttonsLabel As TextLabel
    Private _playButtonsCheckBox As CheckBoxControl2
    Private _stopCheckBox As CheckBoxControl2
    Private _artworkOnlyCheckBox As CheckBoxControl2
    Private _ratingCheckBox As CheckBoxControl2
    Private _loveCheckBox As CheckBoxControl2
    Private _volumeCheckBox As CheckBoxControl2
    Private _shuffleCheckBox As CheckBoxControl2
    Private _muteCheckBox As CheckBoxControl2
    Private _lastFmHeading As TextLabel
    Private _lastFmSeparator As StaticStateControl
    Private _previewCheckBox As CheckBoxControl2

End Class
