<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class SidebarOptionsPanel
	Inherits ThemedUserControl

	Private btnCancel As MessageButton
	Private rbMiddleBio As CheckBoxControl
	Private rbLayoutThumbnail As CheckBoxControl
	Private rbLayoutAlbumTracks As CheckBoxControl
	Private chkPanelColour As CheckBoxControl2
	Private rbMiddleLyrics As CheckBoxControl
	Private fontPicker As FontPicker
	Private btnOK As MessageButton
	Private rbLayoutTrackDetail As CheckBoxControl
	Private lblSidebars As TextLabel
	Private chkRotateArtistPictures As CheckBoxControl2
	Private chkLyricsFont As CheckBoxControl2
	Private chkWideArtwork As CheckBoxControl2
	Private lblLayout As TextLabel
	Private rbMiddleTracks As CheckBoxControl
	Private chkShowBar As CheckBoxControl2
	Private btnApply As MessageButton
	Private chkLeftPanel As CheckBoxControl2
	Private chkRightPanel As CheckBoxControl2
	Private lblMiddlePanel As TextLabel
	Private rbLeftLyrics As CheckBoxControl
	Private rbLeftBio As CheckBoxControl
	Private rbRightBio As CheckBoxControl
	Private rbRightLyrics As CheckBoxControl
	Private chkCustomLayout As CheckBoxControl2
	Private lblOverrides As TextLabel
	Private btnCustomiseLayout As MessageButton
	Private chkPlayerDock As CheckBoxControl2
	Private chkWaveBar As CheckBoxControl2
	Private chkArtistBio As CheckBoxControl2
	Private chkArtistPicture As CheckBoxControl2
	Private chkArtistSearch As CheckBoxControl2
	Private chkAutoColour As CheckBoxControl2

End Class
