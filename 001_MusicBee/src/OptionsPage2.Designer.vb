<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class OptionsPage2
    Inherits ActionHost

    Private btnConfigureHighlighting As MessageButton
    Private lblHighlighting As TextLabel
    Private txtClipboardTags As CommandItem2
    Private lblClipboardTags As TextLabel
    Private chkInPlaceEditing As CheckBoxControl2
    Private btnGenreMapping As MessageButton
    Private lblGenreMapping As TextLabel
    Private lblHeading2 As TextLabel
    Private staticControl1 As StaticStateControl
    Private txtMaxPictureSize As TextBoxControl
    Private lblPictureSizeSeparator As TextLabel
    Private chkArtistGenreOnly As CheckBoxControl2
    Private chkSaveReplayGain As CheckBoxControl2
    Private lblPictureSizeUnits As TextLabel
    Private txtMinPictureSize As TextBoxControl
    Private chkLimitPictureSize As CheckBoxControl2
    Private lblGenreCountSuffix As TextLabel
    Private txtGenreCount As TextBoxControl
    Private chkMultipleGenres As CheckBoxControl2
    Private btnTagProviders As AttachedButton
    Private lblCaption1 As TextLabel
    Private chkAutoDownloadLyrics As CheckBoxControl2
    Private chkAutoSaveLyrics As CheckBoxControl2
    Private chkDisableArtworkDownload As CheckBoxControl2
    Private chkAutoSaveArtwork As CheckBoxControl2
    Private btnLyricsProviders As AttachedButton
    Private btnArtworkProviders As AttachedButton
    Private lblCaption2 As TextLabel
    Private lblCaption3 As TextLabel
    Private lblHeading1 As TextLabel
    Private staticControl2 As StaticStateControl
    Private btnConfigureFields As MessageButton
    Private lblFields As TextLabel
    Private chkRetagOnDrop As CheckBoxControl2
    Private txtFreeDbServer As TextBoxControl
    Private lblFreeDbServer As TextLabel
    Private chkAdjustReplayGain As CheckBoxControl2
    Private txtReplayGainAdjustment As TextBoxControl
    Private lblReplayGainUnits As TextLabel
End Class
