<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class PanelLayoutOptions
    Inherits ActionHost

    Protected Overrides Sub Dispose(disposing As Boolean)
        For Each list As List(Of Control) In Me.panelControls.Values
            For Each childControl As Control In list
                If childControl.Parent Is Nothing Then
                    childControl.Dispose()
                End If
            Next
        Next
        Me.noticeProvider.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private Label1 As TextLabel
    Private menuDockComboBox As ComboBoxControl
    Private tabsDockComboBox As ComboBoxControl
    Private Label2 As TextLabel
    Private Label3 As TextLabel
    Private Label4 As TextLabel
    Private jumpBarOrientationComboBox As ComboBoxControl
    Private Label5 As TextLabel
    Private showInboxCheckBox As CheckBoxControl2
    Private showRadioStationsCheckBox As CheckBoxControl2
    Private showHistoryCheckBox As CheckBoxControl2
    Private showVideoCheckBox As CheckBoxControl2
    Private showAudioBooksCheckBox As CheckBoxControl2
    Private showPodcastsCheckBox As CheckBoxControl2
    Private showBookmarksCheckBox As CheckBoxControl2
    Private showComputerTabCheckBox As CheckBoxControl2
    Private showWebTabCheckBox As CheckBoxControl2
    Private showPlaylistsTabCheckBox As CheckBoxControl2
    Private Label6 As TextLabel
    Private CheckBox1 As CheckBoxControl2
    Private quickBrowseOrientationComboBox As ComboBoxControl
    Private Label7 As TextLabel
    Private MessageButton1 As MessageButton
    Private Label8 As TextLabel
    Private MessageButton2 As MessageButton
    Private visibleNotPlaylistsCheckBox As CheckBoxControl2
    Private showCountCheckBox As CheckBoxControl2
    Private thumbSizeComboBox As ComboBoxControl
    Private Label9 As TextLabel
    Private Label10 As TextLabel
    Private countTypeCheckBox As CheckBoxControl2
    Private Label11 As TextLabel
    Private Label12 As TextLabel
    Private nowPlayingViewComboBox As ComboBoxControl
    Private Label13 As TextLabel
    Private MessageButton3 As MessageButton
    Private Label14 As TextLabel
    Private MessageButton4 As MessageButton
    Private Label15 As TextLabel
    Private guiFontPicker As FontPicker
    Private Label16 As TextLabel
    Private lyricsFontCheckBox As CheckBoxControl2
    Private lyricsFontPicker As FontPicker
    Private lyricsHighlightCheckBox As CheckBoxControl2
    Private Label17 As TextLabel
    Private barWidthTextBox As TextBoxControl
    Private Label18 As TextLabel
    Private graphHeightTextBox As TextBoxControl
    Private Label19 As TextLabel
    Private Label20 As TextLabel
    Private Label21 As TextLabel
    Private Label22 As TextLabel
    Private StaticControl1 As StaticStateControl
    Private Label23 As TextLabel
    Private StaticControl2 As StaticStateControl
    Private Label24 As TextLabel
    Private StaticControl3 As StaticStateControl
    Private Label25 As TextLabel
    Private StaticControl4 As StaticStateControl
    Private Label26 As TextLabel
    Private StaticControl5 As StaticStateControl
    Private Label27 As TextLabel
    Private StaticControl6 As StaticStateControl
    Private guiFontCheckBox As CheckBoxControl2
    Private categoryComboBox As ComboBoxControl
    Private Label28 As TextLabel
    Private MessageButton5 As MessageButton
    Private Label29 As TextLabel
    Private Label30 As TextLabel
    Private Label31 As TextLabel
    Private Label32 As TextLabel
    Private Label33 As TextLabel
    Private Label34 As TextLabel
    Private displayFieldsButton As MessageButton
    Private Label35 As TextLabel
    Private Label36 As TextLabel
    Private StaticControl7 As StaticStateControl
    Private Label37 As TextLabel
    Private Label38 As TextLabel
    Private slimMiddleOption As CheckBoxControl
    Private waveBarOption As CheckBoxControl
    Private showArtworkCheckBox As CheckBoxControl2
    Private slimBelowOption As CheckBoxControl
    Private slimAboveOption As CheckBoxControl
    Private playerFontPicker As FontPicker
    Private visualiserCheckBox As CheckBoxControl2
    Private showRatingCheckBox As CheckBoxControl2
    Private playerFontCheckBox As CheckBoxControl2
    Private showLoveRatingCheckBox As CheckBoxControl2
    Private Label39 As TextLabel
    Private StaticControl8 As StaticStateControl
    Private Label40 As TextLabel
    Private Label41 As TextLabel
    Private showAllCheckBox As CheckBoxControl2
    Private showTextCheckBox As CheckBoxControl2
    Private showMusicExplorerCheckBox As CheckBoxControl2
    Private showNowPlayingCheckBox As CheckBoxControl2
    Private hideInPlaylistsCheckBox As CheckBoxControl2
    Private showAutoDjCheckBox As CheckBoxControl2
    Private showPlaylistManagerCheckBox As CheckBoxControl2
    Private Label42 As TextLabel
    Private narrowScrollBarCheckBox As CheckBoxControl2
    Private Label43 As TextLabel
    Private StaticControl9 As StaticStateControl
    Private showPlayBarCheckBox As CheckBoxControl2
    Private editLayoutButton As MessageButton
    Private showStatsCheckBox As CheckBoxControl2
    Private showPlayDurationCheckBox As CheckBoxControl2
    Private hideHeaderBarCheckBox As CheckBoxControl2
    Private tabsCentredComboBox As ComboBoxControl
    Private Label44 As TextLabel
    Private tabFontPicker As FontPicker
    Private tabFontCheckBox As CheckBoxControl2
    Private highlightTabFontPicker As FontPicker
    Private Label45 As TextLabel
    Private Label46 As TextLabel
    Private artistPicCircleCheckBox As CheckBoxControl2
    Private Label47 As TextLabel
    Private showAlbumCheckBox As CheckBoxControl2
    Private spectrumModeComboBox As ComboBoxControl
    Private Label48 As TextLabel
    Private Label49 As TextLabel
    Private Label50 As TextLabel
    Private Label51 As TextLabel
    Private Label52 As TextLabel
    Private Label53 As TextLabel
    Private Label54 As TextLabel
    Private Label55 As TextLabel
    Private showFlipButtonsCheckBox As CheckBoxControl2
    Private Label56 As TextLabel
    Private skinButton As AttachedButton
    Private priorityComboBox As ComboBoxControl
    Private Label57 As TextLabel
    Private lockLayoutCheckBox As CheckBoxControl2
    Private Label58 As TextLabel
    Private backgroundButton As AttachedButton
    Private backgroundCheckBox As CheckBoxControl2
    Private Label59 As TextLabel
    Private extendedInfoCheckBox As CheckBoxControl2
    Private horizontalLinesOption As CheckBoxControl
    Private allLinesOption As CheckBoxControl
    Private multiLineCheckBox As CheckBoxControl2
    Private MessageButton6 As MessageButton
    Private hiddenBarOption As CheckBoxControl
    Private Label60 As TextLabel
    Private Label61 As TextLabel
    Private textAlignComboBox As ComboBoxControl
    Private compactHeaderCheckBox As CheckBoxControl2
End Class
