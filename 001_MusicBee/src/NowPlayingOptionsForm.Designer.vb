<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class NowPlayingOptionsForm
    Inherits ThemedUserControl

    Private applyButton As MessageButton
    Private closeButton As MessageButton
    Private loveRatingCheckBox As CheckBoxControl2
    Private showRatingCheckBox As CheckBoxControl2
    Private showArtistBioCheckBox As CheckBoxControl2
    Private thumbnailRadio As CheckBoxControl
    Private smallAlbumRadio As CheckBoxControl
    Private label1 As TextLabel
    Private lyricsColourCheckBox As CheckBoxControl2
    Private showLyricsCheckBox As CheckBoxControl2
    Private lyricsFontPicker As FontPicker
    Private showControlsCheckBox As CheckBoxControl2
    Private okButton As MessageButton
    Private trackDetailRadio As CheckBoxControl
    Private artworkSizePanel As ScrollHost
    Private mediumArtworkRadio As CheckBoxControl
    Private label2 As TextLabel
    Private showArtworkCheckBox As CheckBoxControl2
    Private secondaryPanel As ScrollHost
    Private slimMiddleRadio As CheckBoxControl
    Private waveBarRadio As CheckBoxControl
    Private artistSearchCheckBox As CheckBoxControl2
    Private artistPictureRadio As CheckBoxControl
    Private label3 As TextLabel
    Private rotatePicturesCheckBox As CheckBoxControl2
    Private headerCheckBox As CheckBoxControl2
    Private lyricsFontCheckBox As CheckBoxControl2
    Private largeCoverRadio As CheckBoxControl
    Private colourMixRadio As CheckBoxControl
    Private theatreModeRadio As CheckBoxControl
    Private columnsLabel As TextLabel
    Private theatreLayoutCombo As ComboBoxControl
    Private hideTrackInfoCheckBox As CheckBoxControl2
    Private thumbnailModeLabel As TextLabel
    Private showNowPlayingCheckBox As CheckBoxControl2
    Private minimiseTargetCombo As ComboBoxControl
    Private minimiseToLabel As TextLabel
    Private opacitySlider As SeekBar
    Private opacityMaxLabel As TextLabel
    Private opacityMinLabel As TextLabel
    Private label4 As TextLabel
    Private largeArtworkRadio As CheckBoxControl
    Private playlistRadio As CheckBoxControl
    Private smallArtworkRadio As CheckBoxControl
    Private trackInfoButton As MessageButton
    Private autoColourCheckBox As CheckBoxControl2
End Class
