''' <summary>
''' Pairs an application command with the text shown for it, and maps any command to a localised,
''' category-prefixed label. Each instance holds a command and display text fixed in the
''' constructor, plus a writable Index and Icons that the constructor leaves at their defaults.
''' ToString returns the stored display text, so anything that renders an item as a string shows
''' that text rather than the type name. The shared GetLabel function needs no instance: it switches
''' on the command and returns text looked up through Localiser.GetText, or Nothing for a command it
''' has no case for. The shared ToggleCommands array lists six commands, and GetLabel has a case for
''' each of them.
''' </summary>
Friend NotInheritable Class CommandItem
    ''' <summary>
    ''' ReadOnly lets only the constructor assign this, so an item cannot be pointed at a different
    ''' command after it is built.
    ''' </summary>
    Public ReadOnly Command As ApplicationCommand
    ''' <summary>
    ''' Stored exactly as passed to the constructor and never recomputed from Command, so it can
    ''' differ from GetLabel(Command) if the caller passes other text.
    ''' </summary>
    Public ReadOnly DisplayText As String
    ''' <summary>
    ''' Left at 0 by the constructor and freely writable; nothing in this class reads or sets it.
    ''' </summary>
    Public Index As Integer
    ''' <summary>
    ''' Starts as Nothing because the constructor does not assign it, so code that reads it must
    ''' allow for a missing array.
    ''' </summary>
    Public Icons As Bitmap()

    ''' <summary>
    ''' Shared and not ReadOnly, so both the field and the elements of the array it refers to can be
    ''' changed at run time, and every instance sees the same array. Each of the six commands as
    ''' initialised here reaches its own case in GetLabel rather than the final Return Nothing.
    ''' </summary>
    Public Shared ToggleCommands() As ApplicationCommand = New ApplicationCommand() { _
        ApplicationCommand.GeneralToggleShuffle, _
        ApplicationCommand.GeneralToggleRepeatMode, _
        ApplicationCommand.PlaybackToggleReplayGain, _
        ApplicationCommand.GeneralToggleEqualiser, _
        ApplicationCommand.GeneralToggleDsp, _
        ApplicationCommand.ViewToggleShowUpcomingTracks}

    ''' <summary>
    ''' No validation is done: actionName may be Nothing or empty, and DisplayText and ToString then
    ''' return that value unchanged.
    ''' </summary>
    Public Sub New(ByVal cmd As ApplicationCommand, ByVal actionName As String)

        Me.Command = cmd
        Me.DisplayText = actionName

    End Sub

    ''' <summary>
    ''' Because ToString is overridden, string conversion, concatenation and WinForms list or combo
    ''' controls holding these items show DisplayText instead of the class name.
    ''' </summary>
    Public Overrides Function ToString() As String

        Return Me.DisplayText

    End Function

    ''' <summary>
    ''' Maps a command to its label without creating an item. Each case passes a resource key and
    ''' English text to Localiser.GetText and returns its result; the English text starts with a
    ''' category such as Edit, Playback or View, so labels of one category sort next to each other.
    ''' Three range cases build numbered labels from the command's offset within the range, and any
    ''' command with no matching case falls through to Return Nothing.
    ''' </summary>
    Public Shared Function GetLabel(ByVal cmd As ApplicationCommand) As String

        ' Select Case tests the cases from top to bottom and takes the first match, so a command
        ' that appears in more than one case, or inside a range and also on its own, only ever
        ' reaches the first of them.
        Select Case cmd

            ' The category word comes from the label text, not from the enum member name: later
            ' cases put FileOpenWindowsExplorer under General, GeneralReloadHard and ToolsRescan
            ' under File, and EditRemoveTags under Tools.
            Case ApplicationCommand.EditSelectAll
                Return Localiser.GetText("Sys.msg.EdSeAl", "Edit: Select All")

            Case ApplicationCommand.EditClickedColumn
                Return Localiser.GetText("Sys.msg.EACC", "Edit: Amend Clicked Column")

            Case ApplicationCommand.EditProperties
                Return Localiser.GetText("Sys.msg.EAFT", "Edit: Edit Tags for Selected Files")

            Case ApplicationCommand.EditPropertiesPlaying
                Return Localiser.GetText("Sys.msg.EAFTp", "Edit: Edit Tags for Playing File")

            Case ApplicationCommand.EditSave
                Return Localiser.GetText("Sys.msg.EdSave", "Edit: Save")

            Case ApplicationCommand.EditSaveGotoNext
                Return Localiser.GetText("Sys.msg.EdSaveNe", "Edit: Save/ Goto Next")

            Case ApplicationCommand.EditUndo
                Return Localiser.GetText("Sys.msg.EUndoC", "Edit: Undo Tag Changes")

            Case ApplicationCommand.EditOpenTagInspector
                Return Localiser.GetText("Sys.msg.EdOpeTagIns", "Edit: Inspect Tags")

            Case ApplicationCommand.EditCustomSearch
                Return Localiser.GetText("Sys.msg.EdCuSe", "Edit: Custom Search")

            Case ApplicationCommand.EditHighlightingRules
                Return Localiser.GetText("Sys.msg.EdHighRules", "Edit: Highlighting Rules")

            Case ApplicationCommand.EditPreferences
                Return Localiser.GetText("Sys.msg.ECMP", "Edit: Configure MusicBee Preferences")

            Case ApplicationCommand.EditTimestamp
                Return Localiser.GetText("Sys.msg.EITiSL", "Edit: Insert Timestamp in Synchronised Lyrics")

            Case ApplicationCommand.EditConfigureCustomTags
                Return Localiser.GetText("Sys.msg.ECCVTag", "Edit: Configure Custom/ Virtual Tags")

            ' EditCopy and EditCopyAll are separate commands with separate keys; the labels differ
            ' only in scope, tags and artwork alone versus those plus play counters and rating.
            Case ApplicationCommand.EditCopy
                Return Localiser.GetText("Sys.msg.EdCopTagOn", "Edit: Copy Tags and Artwork Only")

            Case ApplicationCommand.EditCopyAll
                Return Localiser.GetText("Sys.msg.EdCopTagAll", "Edit: Copy Tags, Artwork, Play Counters and Rating")

            Case ApplicationCommand.EditPaste
                Return Localiser.GetText("Sys.msg.EdCopPast", "Edit: Paste Copied Tags")

            Case ApplicationCommand.EditCropSelectedFiles
                Return Localiser.GetText("Sys.msg.EdCropSe", "Edit: Crop to Selected Files")

            Case ApplicationCommand.EditToggleMarkNoLyrics
                Return Localiser.GetText("Sys.msg.EdMarkNoL", "Edit: Toggle Mark as Having No Lyrics")

            Case ApplicationCommand.FileScanNewMedia
                Return Localiser.GetText("Sys.msg.FSfNM", "File: Scan Folders for New Files")

            ' This key is GeRe2 while GeneralReload further down uses GeRe; the suffix keeps the
            ' two keys distinct even though their labels sit in different categories.
            Case ApplicationCommand.GeneralReloadHard
                Return Localiser.GetText("Sys.msg.GeRe2", "File: Rescan Monitored Folders")

            Case ApplicationCommand.ToolsRescan
                Return Localiser.GetText("Sys.msg.GeResFiTa", "File: Rescan Selected Files")

            Case ApplicationCommand.FileOpenUrl
                Return Localiser.GetText("Sys.msg.FOFoU", "File: Open File or Stream")

            Case ApplicationCommand.GeneralResetFilters
                Return Localiser.GetText("Sys.msg.GenResFil", "General: Reset Search and Browse Filters")

            Case ApplicationCommand.GeneralGoBack
                Return Localiser.GetText("Sys.msg.GenNavBac", "General: Navigate Back")

            Case ApplicationCommand.GeneralGoBack
                Return Localiser.GetText("Sys.msg.GenNavBac", "General: Navigate Back")

            Case ApplicationCommand.GeneralGoForward
                Return Localiser.GetText("Sys.msg.GenNavFor", "General: Navigate Forward")

            ' Every command value from GeneralGojt0 through GeneralGojt8 inclusive lands here.
            ' Subtracting GeneralGojt0 gives a zero-based offset and adding 1 makes it one-based,
            ' so GeneralGojt0 yields Goto Tab 1 and a value three above it yields Goto Tab 4. The
            ' localised text goes through String.Format, so a translation must keep the {0}
            ' placeholder to show the number, and unbalanced braces in it make String.Format throw
            ' a FormatException.
            Case ApplicationCommand.GeneralGojt0 To ApplicationCommand.GeneralGojt8
                Return String.Format(Localiser.GetText("Sys.msg.GenGoTab", "General: Goto Tab {0}"), cmd - ApplicationCommand.GeneralGojt0 + 1)

            Case ApplicationCommand.GeneralGotoSearch
                Return Localiser.GetText("Sys.msg.GGTSB", "General: Goto Text Search Box")

            ' The doubled quotes are the VB escape for a single quote character, so the label
            ' shows the list name inside quotes.
            Case ApplicationCommand.GeneralGotoNowPlayingTrack
                Return Localiser.GetText("Sys.msg.GGPTiNPL", "General: Goto Playing Track in ""Playing Tracks List""")

            Case ApplicationCommand.GeneralLocateInCurrentNowPlayingTrack
                Return Localiser.GetText("Sys.msg.GFPTiCT", "General: Goto Playing Track at Source")

            Case ApplicationCommand.GeneralLocateSelectedTrack
                Return Localiser.GetText("Sys.msg.GLSTiLib", "General: Locate Selected Track in Library")

            Case ApplicationCommand.FileOpenWindowsExplorer
                Return Localiser.GetText("Sys.msg.GLSTiWE", "General: Locate Selected Track in Windows Explorer")

            Case ApplicationCommand.GeneralLocateInComputerSelectedTrack
                Return Localiser.GetText("Sys.msg.GLSTinCN", "General: Locate Selected Track in Computer Node")

            Case ApplicationCommand.GeneralReload
                Return Localiser.GetText("Sys.msg.GeRe", "General: Refresh")

            Case ApplicationCommand.GeneralRestart
                Return Localiser.GetText("Sys.msg.GeRestart", "General: Restart MusicBee")

            Case ApplicationCommand.GeneralExitApplication
                Return Localiser.GetText("Sys.msg.GeExMu", "General: Exit MusicBee")

            Case ApplicationCommand.GeneralActivateAutoShutdown
                Return Localiser.GetText("Sys.msg.GeAcAu", "General: Activate Auto-Shutdown")

            Case ApplicationCommand.GeneralToggleSearchScope
                Return Localiser.GetText("Sys.msg.GTSeEntLib", "General: Toggle Search Entire Library")

            ' Multimedia and Playback each have their own Play/Pause, Stop and next/previous
            ' commands, with separate keys, so these cases cannot be merged with the Playback ones
            ' below.
            Case ApplicationCommand.MultiMediaNext
                Return Localiser.GetText("Sys.msg.MuNe", "Multimedia: Next")

            Case ApplicationCommand.MultiMediaPlayPause
                Return Localiser.GetText("Sys.msg.MuPl", "Multimedia: Play/Pause")

            Case ApplicationCommand.MultiMediaPrevious
                Return Localiser.GetText("Sys.msg.MuPr", "Multimedia: Previous")

            Case ApplicationCommand.MultiMediaStop
                Return Localiser.GetText("Sys.msg.MuSt", "Multimedia: Stop")

            Case ApplicationCommand.NowPlayingBookmark
                Return Localiser.GetText("Sys.msg.NPSEBmk", "Now Playing: Start/ End Bookmark")

            Case ApplicationCommand.NowPlayingListClear
                Return Localiser.GetText("Sys.msg.NPLC", "Now Playing List: Clear")

            Case ApplicationCommand.NowPlayingListClearBefore
                Return Localiser.GetText("Sys.msg.NPLCBST", "Now Playing List: Clear Before Selected Track")

            Case ApplicationCommand.NowPlayingListSave
                Return Localiser.GetText("Sys.msg.NPLSav", "Now Playing List: Save")

            Case ApplicationCommand.PlaybackNextTrack
                Return Localiser.GetText("Sys.msg.PPNT", "Playback: Play Next Track")

            Case ApplicationCommand.PlaybackJumpToRandom
                Return Localiser.GetText("Sys.msg.PRTrack", "Playback: Play Random Track")

            Case ApplicationCommand.PlaybackNextAlbum
                Return Localiser.GetText("Sys.msg.PPNA", "Playback: Play Next Album")

            Case ApplicationCommand.PlaybackPlayPause
                Return Localiser.GetText("Sys.msg.PlPl", "Playback: Play/Pause")

            Case ApplicationCommand.PlaybackPreviousTrack
                Return Localiser.GetText("Sys.msg.PlPrTr", "Playback: Play Previous Track")

            Case ApplicationCommand.PlaybackPreviousAlbum
                Return Localiser.GetText("Sys.msg.PlPrAl", "Playback: Play Previous Album")

            ' The skip amounts of 5 seconds, 20 seconds and 1 minute exist here only as label
            ' text; nothing in this function reads an actual skip length, so the text and its
            ' translations must be kept in step with it by hand.
            Case ApplicationCommand.PlaybackSkipBack
                Return Localiser.GetText("Sys.msg.PSB5s", "Playback: Skip Back 5 seconds")

            Case ApplicationCommand.PlaybackSkipForward
                Return Localiser.GetText("Sys.msg.PSF5s", "Playback: Skip Forward 5 seconds")

            Case ApplicationCommand.PlaybackMediumSkipBack
                Return Localiser.GetText("Sys.msg.PSB20", "Playback: Skip Back 20 seconds")

            Case ApplicationCommand.PlaybackMediumSkipForward
                Return Localiser.GetText("Sys.msg.PSF20", "Playback: Skip Forward 20 seconds")

            Case ApplicationCommand.PlaybackLargeSkipBack
                Return Localiser.GetText("Sys.msg.PSB1m", "Playback: Skip Back 1 minute")

            Case ApplicationCommand.PlaybackLargeSkipForward
                Return Localiser.GetText("Sys.msg.PSF1m", "Playback: Skip Forward 1 minute")

            Case ApplicationCommand.PlaybackStop
                Return Localiser.GetText("Sys.msg.PlSt", "Playback: Stop")

            Case ApplicationCommand.PlaybackStopAfterCurrent
                Return Localiser.GetText("Sys.msg.PSAC", "Playback: Stop After Current")

            Case ApplicationCommand.PlaybackPlayNow
                Return Localiser.GetText("Sys.msg.PlPlNo", "Playback: Play Now")

            Case ApplicationCommand.PlaybackPlayAlbumNow
                Return Localiser.GetText("Sys.msg.PlAlbNo", "Playback: Play Album Now")

            Case ApplicationCommand.PlaybackPlayNext
                Return Localiser.GetText("Sys.msg.PlQuNe", "Playback: Queue Next")

            Case ApplicationCommand.PlaybackPlayLast
                Return Localiser.GetText("Sys.msg.PlQuLa", "Playback: Queue Last")

            Case ApplicationCommand.PlaybackToggleSkip
                Return Localiser.GetText("Sys.msg.PTST", "Playback: Skip Selected Tracks")

            Case ApplicationCommand.PlaybackStartAutoDj
                Return Localiser.GetText("Sys.msg.PlStAu", "Playback: Start/Stop Auto-DJ")

            Case ApplicationCommand.PlaybackPlayAllShuffled
                Return Localiser.GetText("Sys.msg.PPLS", "Playback: Play Library Shuffled")

            Case ApplicationCommand.PlaybackPlayAllInPanelShuffled
                Return Localiser.GetText("Sys.msg.PPDFS", "Playback: Play Displayed Files Shuffled")

            ' These Player labels cover five of the ToggleCommands entries: GeneralToggleShuffle,
            ' GeneralToggleRepeatMode, PlaybackToggleReplayGain, GeneralToggleEqualiser and
            ' GeneralToggleDsp; the sixth is labelled under View further down.
            Case ApplicationCommand.GeneralToggleShuffle
                Return Localiser.GetText("Sys.msg.PTSM", "Player: Toggle Shuffle Mode")

            Case ApplicationCommand.GeneralToggleRepeatMode
                Return Localiser.GetText("Sys.msg.PTRM", "Player: Toggle Repeat Mode")

            ' The key PRGT belongs to Replay Gain Toggle, so Replay Gain Track below uses PRGT.2;
            ' the same .2 suffix is used wherever two labels would abbreviate to the same key, and
            ' any new case needs a key that no other case uses.
            Case ApplicationCommand.PlaybackToggleReplayGain
                Return Localiser.GetText("Sys.msg.PRGT", "Player: Replay Gain Toggle")

            Case ApplicationCommand.PlaybackReplayGainAlbum
                Return Localiser.GetText("Sys.msg.PRGA", "Player: Replay Gain Album")

            Case ApplicationCommand.PlaybackReplayGainSmart
                Return Localiser.GetText("Sys.msg.PRGS", "Player: Replay Gain Smart")

            Case ApplicationCommand.PlaybackReplayGainTrack
                Return Localiser.GetText("Sys.msg.PRGT.2", "Player: Replay Gain Track")

            Case ApplicationCommand.PlaybackVolumeMute
                Return Localiser.GetText("Sys.msg.PVMO", "Player: Volume Mute On/Off")

            Case ApplicationCommand.PlaybackVolumeDown
                Return Localiser.GetText("Sys.msg.PlVoDo", "Player: Volume Down")

            Case ApplicationCommand.PlaybackVolumeUp
                Return Localiser.GetText("Sys.msg.PlVoUp", "Player: Volume Up")

            ' The 10% step, like the skip lengths above, is stated only in the label text.
            Case ApplicationCommand.PlaybackTempoDecrease
                Return Localiser.GetText("Sys.msg.PlDecTemp", "Player: Tempo Decrease (-10%)")

            Case ApplicationCommand.PlaybackTempoIncrease
                Return Localiser.GetText("Sys.msg.PlIncTemp", "Player: Tempo Increase (+10%)")

            Case ApplicationCommand.PlaybackTempoReset
                Return Localiser.GetText("Sys.msg.PlResTemp", "Player: Tempo Reset")

            Case ApplicationCommand.PlaybackTempoAssignPreset
                Return Localiser.GetText("Sys.msg.PlTempSet", "Player: Tempo Preset: Set")

            Case ApplicationCommand.PlaybackTempoUsePreset
                Return Localiser.GetText("Sys.msg.PlTempUse", "Player: Tempo Preset: Use")

            Case ApplicationCommand.GeneralToggleEqualiser
                Return Localiser.GetText("Sys.msg.PlToEqua", "Player: Toggle Equaliser On/Off")

            Case ApplicationCommand.GeneralToggleDsp
                Return Localiser.GetText("Sys.msg.PlToDSP", "Player: Toggle DSP On/Off")

            ' Tick down and tick up move a rating by half a star, per the labels; the fixed
            ' ratings that follow run from 0 to 5 in half-star steps, and the enum suffix drops
            ' the decimal point, so RatingSelectedFiles35 means 3.5 stars.
            Case ApplicationCommand.RatingSelectedFilesTickDown
                Return Localiser.GetText("Sys.msg.RST0sD", "Rating Selected Tracks: 0.5 stars Down")

            Case ApplicationCommand.RatingSelectedFilesTickUp
                Return Localiser.GetText("Sys.msg.RST0sU", "Rating Selected Tracks: 0.5 stars Up")

            ' RatingSelectedFiles0 and RatingSelectedFilesNone are different commands, labelled No
            ' stars and Unrated, so a zero rating and the absence of a rating stay distinct.
            Case ApplicationCommand.RatingSelectedFiles0
                Return Localiser.GetText("Sys.msg.RSTNs", "Rating Selected Tracks: No stars")

            Case ApplicationCommand.RatingSelectedFiles05
                Return Localiser.GetText("Sys.msg.RST0s", "Rating Selected Tracks: 0.5 stars")

            Case ApplicationCommand.RatingSelectedFiles1
                Return Localiser.GetText("Sys.msg.RST1s", "Rating Selected Tracks: 1 star")

            ' RST1s is already used by the 1 star case, so 1.5 stars takes RST1s.2; the 2.5, 3.5
            ' and 4.5 cases follow the same pattern.
            Case ApplicationCommand.RatingSelectedFiles15
                Return Localiser.GetText("Sys.msg.RST1s.2", "Rating Selected Tracks: 1.5 stars")

            Case ApplicationCommand.RatingSelectedFiles2
                Return Localiser.GetText("Sys.msg.RST2s", "Rating Selected Tracks: 2 stars")

            Case ApplicationCommand.RatingSelectedFiles25
                Return Localiser.GetText("Sys.msg.RST2s.2", "Rating Selected Tracks: 2.5 stars")

            Case ApplicationCommand.RatingSelectedFiles3
                Return Localiser.GetText("Sys.msg.RST3s", "Rating Selected Tracks: 3 stars")

            Case ApplicationCommand.RatingSelectedFiles35
                Return Localiser.GetText("Sys.msg.RST3s.2", "Rating Selected Tracks: 3.5 stars")

            Case ApplicationCommand.RatingSelectedFiles4
                Return Localiser.GetText("Sys.msg.RST4s", "Rating Selected Tracks: 4 stars")

            Case ApplicationCommand.RatingSelectedFiles45
                Return Localiser.GetText("Sys.msg.RST4s.2", "Rating Selected Tracks: 4.5 stars")

            Case ApplicationCommand.RatingSelectedFiles5
                Return Localiser.GetText("Sys.msg.RST5s", "Rating Selected Tracks: 5 stars")

            Case ApplicationCommand.RatingSelectedFilesNone
                Return Localiser.GetText("Sys.msg.RSTU", "Rating Selected Tracks: Unrated")

            Case ApplicationCommand.RatingSelectedFilesToggleLove
                Return Localiser.GetText("Sys.msg.RSTTL(L", "Rating Selected Tracks: Toggle Love (on Last.fm)")

            ' The Now Playing rating cases match the Selected Tracks ones one for one, with RNP in
            ' place of RST in each key.
            Case ApplicationCommand.RatingNowPlayingTickDown
                Return Localiser.GetText("Sys.msg.RNP0sD", "Rating Now Playing: 0.5 stars Down")

            Case ApplicationCommand.RatingNowPlayingTickUp
                Return Localiser.GetText("Sys.msg.RNP0sU", "Rating Now Playing: 0.5 stars Up")

            Case ApplicationCommand.RatingNowPlaying0
                Return Localiser.GetText("Sys.msg.RNPNs", "Rating Now Playing: No stars")

            Case ApplicationCommand.RatingNowPlaying05
                Return Localiser.GetText("Sys.msg.RNP0s", "Rating Now Playing: 0.5 stars")

            Case ApplicationCommand.RatingNowPlaying1
                Return Localiser.GetText("Sys.msg.RNP1s", "Rating Now Playing: 1 star")

            Case ApplicationCommand.RatingNowPlaying15
                Return Localiser.GetText("Sys.msg.RNP1s.2", "Rating Now Playing: 1.5 stars")

            Case ApplicationCommand.RatingNowPlaying2
                Return Localiser.GetText("Sys.msg.RNP2s", "Rating Now Playing: 2 stars")

            Case ApplicationCommand.RatingNowPlaying25
                Return Localiser.GetText("Sys.msg.RNP2s.2", "Rating Now Playing: 2.5 stars")

            Case ApplicationCommand.RatingNowPlaying3
                Return Localiser.GetText("Sys.msg.RNP3s", "Rating Now Playing: 3 stars")

            Case ApplicationCommand.RatingNowPlaying35
                Return Localiser.GetText("Sys.msg.RNP3s.2", "Rating Now Playing: 3.5 stars")

            Case ApplicationCommand.RatingNowPlaying4
                Return Localiser.GetText("Sys.msg.RNP4s", "Rating Now Playing: 4 stars")

            Case ApplicationCommand.RatingNowPlaying45
                Return Localiser.GetText("Sys.msg.RNP4s.2", "Rating Now Playing: 4.5 stars")

            Case ApplicationCommand.RatingNowPlaying5
                Return Localiser.GetText("Sys.msg.RNP5s", "Rating Now Playing: 5 stars")

            Case ApplicationCommand.RatingNowPlayingNone
                Return Localiser.GetText("Sys.msg.RNPU", "Rating Now Playing: Unrated")

            Case ApplicationCommand.RatingNowPlayingToggleLove
                Return Localiser.GetText("Sys.msg.RNPTL(L", "Rating Now Playing: Toggle Love (on Last.fm)")

            Case ApplicationCommand.SendToAutoDj
                Return Localiser.GetText("Sys.msg.STAutoDj", "Send To: Auto-DJ")

            Case ApplicationCommand.SendToClipboard
                Return Localiser.GetText("Sys.msg.STC(f", "Send To: Clipboard (selected files)")

            Case ApplicationCommand.SendToClipboardNowPlaying
                Return Localiser.GetText("Sys.msg.STC(p", "Send To: Clipboard (now playing)")

            ' Every value from ExtAppFqfs0 through ExtAppFqfs7 inclusive lands here. The one-based
            ' offset is appended in square brackets after the localised text instead of being
            ' formatted into it, so translations need no placeholder; ExtAppFqfs0 gives the text
            ' followed by [1], and a value two above it gives [3].
            Case ApplicationCommand.ExtAppFqfs0 To ApplicationCommand.ExtAppFqfs7
                Return Localiser.GetText("Sys.msg.STEA(f", "Send To: External Application (selected files)") & " [" & CStr(cmd - ApplicationCommand.ExtAppFqfs0 + 1) & "]"

            ' Only the selected-files variant is numbered; the now playing variant has a single
            ' label.
            Case ApplicationCommand.SendToExternalServiceNowPlaying
                Return Localiser.GetText("Sys.msg.STEA(p", "Send To: External Application (now playing)")

            Case ApplicationCommand.SendToLibrary
                Return Localiser.GetText("Sys.msg.SeToLi", "Send To: Library")

            Case ApplicationCommand.SendToInbox
                Return Localiser.GetText("Sys.msg.SeToIn", "Send To: Inbox")

            Case ApplicationCommand.SendToOrganisedFolder
                Return Localiser.GetText("Sys.msg.SeToOrgFolM", "Send To: Move to Organised Folder")

            Case ApplicationCommand.SendToOrganisedFolderCopy
                Return Localiser.GetText("Sys.msg.SeToOrgFolC", "Send To: Copy to Organised Folder")

            Case ApplicationCommand.SendToNewPlaylist
                Return Localiser.GetText("Sys.msg.SendToNewPlay", "Send To: New Playlist (selected files)")

            ' Active Playlist has two commands, told apart by the now playing and selected files
            ' suffixes in their labels and by separate keys.
            Case ApplicationCommand.SendPlayingToActivePlaylist
                Return Localiser.GetText("Sys.msg.SendPlToAcPl", "Send To: Active Playlist (now playing)")

            Case ApplicationCommand.SendToActivePlaylist
                Return Localiser.GetText("Sys.msg.SendToAcPlay", "Send To: Active Playlist (selected files)")

            Case ApplicationCommand.SendToActiveDevice
                Return Localiser.GetText("Sys.msg.SendToAcDev", "Send To: Active Device")

            ' These two labels describe opposite directions of one replacement, so swapping their
            ' texts would reverse what users expect each command to do.
            Case ApplicationCommand.SendToReplaceFileSelectSource
                Return Localiser.GetText("Sys.msg.SenToRtSF", "Send To: Replace Selected File with Another")

            Case ApplicationCommand.SendToReplaceFileSelectTarget
                Return Localiser.GetText("Sys.msg.SenToSFRaF", "Send To: Selected File Replaces another File")

            Case ApplicationCommand.SendToFolderMove
                Return Localiser.GetText("Sys.msg.SenMSFTF", "Send To: Move to Folder")

            ' The three tab commands have File enum names but are labelled under Tabs.
            Case ApplicationCommand.FileNewTab
                Return Localiser.GetText("Sys.msg.TCNT", "Tabs: Create New Tab")

            Case ApplicationCommand.FileCloseTab
                Return Localiser.GetText("Sys.msg.TaClTa", "Tabs: Close Tab")

            Case ApplicationCommand.FileNewPlaylistInTab
                Return Localiser.GetText("Sys.msg.TCPiaNT", "Tabs: Create Playlist in a New Tab")

            Case ApplicationCommand.ToolsTagSearchAndReplace
                Return Localiser.GetText("Sys.msg.TSaR", "Tools: Search and Replace")

            Case ApplicationCommand.EditRemoveTags
                Return Localiser.GetText("Sys.msg.TRemTag", "Tools: Remove Tags")

            Case ApplicationCommand.ToolsFindArtwork
                Return Localiser.GetText("Sys.msg.TooDwnArt", "Tools: Download Artwork")

            Case ApplicationCommand.ToolsAlbumArtworkManager
                Return Localiser.GetText("Sys.msg.TooAlbArt", "Tools: Album Artwork Manager")

            Case ApplicationCommand.ToolsArtistThumbManager
                Return Localiser.GetText("Sys.msg.TooArtThumb", "Tools: Artist Thumb Manager")

            Case ApplicationCommand.ToolsAutoNumber
                Return Localiser.GetText("Sys.msg.ToAuTr", "Tools: Auto-Number Tracks")

            Case ApplicationCommand.ToolsAutoOrganise
                Return Localiser.GetText("Sys.msg.ToAuFi", "Tools: Organise Files")

            Case ApplicationCommand.ToolsAutoTagAlbum
                Return Localiser.GetText("Sys.msg.TAbA", "Tools: Auto-Tag by Album")

            ' The five Auto-Tag by Track cases share the label prefix and the TAbT- key prefix,
            ' and differ only in the part after the dash.
            Case ApplicationCommand.ToolsAutoTagAll
                Return Localiser.GetText("Sys.msg.TAbT-UT", "Tools: Auto-Tag by Track - Update Tags")

            Case ApplicationCommand.ToolsAutoTagMissingTags
                Return Localiser.GetText("Sys.msg.TAbT-UMT", "Tools: Auto-Tag by Track - Update Missing Tags")

            Case ApplicationCommand.ToolsAutoTagMissingPictures
                Return Localiser.GetText("Sys.msg.TAbT-UMAP", "Tools: Auto-Tag by Track - Update Missing Album Pictures")

            Case ApplicationCommand.ToolsAutoTagMissingLyrics
                Return Localiser.GetText("Sys.msg.TAbT-UMLyr", "Tools: Auto-Tag by Track - Update Missing Lyrics")

            Case ApplicationCommand.ToolsAutoTagInfer
                Return Localiser.GetText("Sys.msg.TAbT-IfF", "Tools: Auto-Tag by Track - Infer Tags from Filename")

            Case ApplicationCommand.ToolsConvertFormat
                Return Localiser.GetText("Sys.msg.ToCoFo", "Tools: Convert Format")

            Case ApplicationCommand.ToolsManageDuplicates
                Return Localiser.GetText("Sys.msg.ToManDup", "Tools: Manage Duplicates")

            Case ApplicationCommand.ToolsAnalyseVolume
                Return Localiser.GetText("Sys.msg.ToAnVo", "Tools: Analyse Volume")

            Case ApplicationCommand.ToolsUndoLevelVolume
                Return Localiser.GetText("Sys.msg.TUVL", "Tools: Undo Volume Leveling")

            Case ApplicationCommand.ToolsRipCd
                Return Localiser.GetText("Sys.msg.ToRiCD", "Tools: Rip CD")

            Case ApplicationCommand.ToolsSyncPlayCountLastFm
                Return Localiser.GetText("Sys.msg.TSPCtL", "Tools: Synchronise Play Count to Last.fm")

            Case ApplicationCommand.ToolsLocateMissingFiles
                Return Localiser.GetText("Sys.msg.TLocMFil", "Tools: Locate Missing Files")

            Case ApplicationCommand.WebDownloadNow
                Return Localiser.GetText("Sys.msg.WDCD", "Web: Download/ Cancel Download")

            ' Fifteen values land here, from WebOpenLink0SelectedFile through 14 above it. Unlike
            ' the other two ranges, the offset is not increased by 1: offset 0 is shown as
            ' Wikipedia and offsets 1 to 14 as their own number, so a value five above the base
            ' gives [5]. The bracketed part, including the word Wikipedia, is not passed through
            ' the localiser.
            Case ApplicationCommand.WebOpenLink0SelectedFile To ApplicationCommand.WebOpenLink0SelectedFile + 14
                Return Localiser.GetText("Sys.msg.WOLsf", "Web: Open Link (selected files)") & " [" &
                    If(cmd = ApplicationCommand.WebOpenLink0SelectedFile, "Wikipedia", (cmd - ApplicationCommand.WebOpenLink0SelectedFile).ToString()) & "]"

            Case ApplicationCommand.ViewApplicationMinimise
                Return Localiser.GetText("Sys.msg.ViApMi", "View: Application Minimise/ Restore")

            ' GeneralShowMainPanel is labelled under View despite its General enum name.
            Case ApplicationCommand.GeneralShowMainPanel
                Return Localiser.GetText("Sys.msg.ViApRe", "View: Show Main Player")

            Case ApplicationCommand.ViewLayoutArtwork
                Return Localiser.GetText("Sys.msg.VPLA", "View: Panel Layout: Album Covers")

            Case ApplicationCommand.ViewLayoutArtists
                Return Localiser.GetText("Sys.msg.VPLArti", "View: Panel Layout: Artists")

            Case ApplicationCommand.ViewLayoutAlbumAndTracks
                Return Localiser.GetText("Sys.msg.VPLAaT", "View: Panel Layout: Album and Tracks")

            Case ApplicationCommand.ViewLayoutJukebox
                Return Localiser.GetText("Sys.msg.VPLTJu", "View: Panel Layout: Jukebox")

            Case ApplicationCommand.ViewLayoutTrackDetails
                Return Localiser.GetText("Sys.msg.VPLTD", "View: Panel Layout: Track Details")

            Case ApplicationCommand.ViewEqualiser
                Return Localiser.GetText("Sys.msg.ViShEq", "View: Toggle Show Equaliser")

            Case ApplicationCommand.ViewToggleNowPlayingBar
                Return Localiser.GetText("Sys.msg.VTPlTBar", "View: Toggle Show Now Playing Bar")

            ' Both Reset enum members are labelled as toggles that show a browser; users see the
            ' label text, not the member name.
            Case ApplicationCommand.ViewResetTrackBrowser
                Return Localiser.GetText("Sys.msg.ViShTrBrow", "View: Toggle Show Column Browser")

            Case ApplicationCommand.ViewResetThumbBrowser
                Return Localiser.GetText("Sys.msg.ViShThbBrow", "View: Toggle Show Thumbnail Browser")

            Case ApplicationCommand.ViewLyricsFloating
                Return Localiser.GetText("Sys.msg.VSLiFW", "View: Show Lyrics in Floating Window")

            Case ApplicationCommand.ViewNowPlayingNotification
                Return Localiser.GetText("Sys.msg.VSNPN", "View: Show Now Playing Notification")

            Case ApplicationCommand.ViewNowPlayingTrackFinder
                Return Localiser.GetText("Sys.msg.VSNPTF", "View: Show Now Playing Track Finder")

            Case ApplicationCommand.ViewToggleLockDown
                Return Localiser.GetText("Sys.msg.VTLM", "View: Toggle Lockdown Mode")

            Case ApplicationCommand.ViewToggleShowHeaderBar
                Return Localiser.GetText("Sys.msg.VTogShHB", "View: Toggle Show Header Bar")

            Case ApplicationCommand.ViewToggleLeftPanel
                Return Localiser.GetText("Sys.msg.VTSLPan", "View: Toggle Show Left Panel")

            Case ApplicationCommand.ViewToggleLeftMainPanel
                Return Localiser.GetText("Sys.msg.VTSLMPan", "View: Toggle Show Left Main Panel")

            Case ApplicationCommand.ViewToggleRightMainPanel
                Return Localiser.GetText("Sys.msg.VTSRMPan", "View: Toggle Show Right Main Panel")

            Case ApplicationCommand.ViewToggleRightPanel
                Return Localiser.GetText("Sys.msg.VTSRPan", "View: Toggle Show Right Panel")

            ' The sixth ToggleCommands entry, and the only one labelled under View rather than
            ' Player.
            Case ApplicationCommand.ViewToggleShowUpcomingTracks
                Return Localiser.GetText("Sys.msg.VTSRUpcTr", "View: Toggle Show Upcoming Tracks")

            Case ApplicationCommand.ViewToggleVisualiser
                Return Localiser.GetText("Sys.msg.VSSVis", "View: Show Visualiser")

            Case ApplicationCommand.ViewVisualiserToggleFullScreen
                Return Localiser.GetText("Sys.msg.VSSVisMax", "View: Show Visualiser Full Screen")

            ' Label and enum name differ here, and also for ViewJumpList and ViewToggleMicroPlayer
            ' below, so search by enum member rather than by label text when looking for a case.
            Case ApplicationCommand.ViewFilesToEdit
                Return Localiser.GetText("Sys.msg.VSTM", "View: Show Tag Manager")

            Case ApplicationCommand.ViewToggleMiniPlayer
                Return Localiser.GetText("Sys.msg.VSMP", "View: Show Mini Player")

            Case ApplicationCommand.ViewToggleMicroPlayer
                Return Localiser.GetText("Sys.msg.VSCP", "View: Show Compact Player")

            Case ApplicationCommand.ViewJumpList
                Return Localiser.GetText("Sys.msg.VSNPA", "View: Show Now Playing Assistant")

            Case ApplicationCommand.ViewDecreaseLyricsFont
                Return Localiser.GetText("Sys.msg.VLFD", "View: Lyrics Font Decrease")

            Case ApplicationCommand.ViewIncreaseLyricsFont
                Return Localiser.GetText("Sys.msg.VLFI", "View: Lyrics Font Increase")

            Case ApplicationCommand.ViewShowFullSizeArtwork
                Return Localiser.GetText("Sys.msg.VShowPic", "View: Show Artwork")

            Case ApplicationCommand.ViewPauseArtworkRotation
                Return Localiser.GetText("Sys.msg.VSRARot", "View: Suspend/ Resume Artwork Rotation")

            Case ApplicationCommand.ViewToggleVerticalTagEditor
                Return Localiser.GetText("Sys.msg.VTSVerTag", "View: Toggle Show Vertical Tag Editor")

            Case ApplicationCommand.ViewToggleAzBar
                Return Localiser.GetText("Sys.msg.VTAzBar", "View: Toggle Show AZ Bar")

            ' This is the last case; any command not matched above, including values outside the
            ' three ranges, continues to Return Nothing.
            Case ApplicationCommand.ViewCollapseNodes
                Return Localiser.GetText("Sys.msg.VColTrNode", "View: Collapse All Tree Nodes")

        End Select

        ' Returns Nothing rather than an empty string or the enum member name, so callers must
        ' check for it before using the result as text, for example before passing it to the
        ' constructor as actionName.
        Return Nothing

    End Function

End Class
