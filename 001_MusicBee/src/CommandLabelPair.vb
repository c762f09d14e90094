''' <summary>
''' Pairs an ApplicationCommand with display text, and turns commands into localised labels that
''' start with a category. The constructor fixes the command and its text, while TextWidth and Icons
''' stay open for callers to fill in later. GetCommandLabel is the shared lookup that produces such
''' text: it switches on the command, passes a translation key and an English wording to
''' Localisation.GetTranslation, and returns Nothing for any command it does not list. ToString
''' returns the stored text, so a pair can be shown directly wherever objects are rendered as
''' strings. BinaryCommands is a separate shared list of six commands, each of which GetCommandLabel
''' also labels.
''' </summary>
Class CommandLabelPair
    ''' <summary>
    ''' The command this entry stands for. It is ReadOnly, so only the constructor can set it, and
    ''' it cannot drift away from the text given alongside it.
    ''' </summary>
    Public ReadOnly Command As ApplicationCommand
    ''' <summary>
    ''' The label shown for Command. It is also ReadOnly and set once in the constructor. ToString
    ''' returns it unchanged, so whatever string the caller passed in, including Nothing, is what a
    ''' list or combo box displays.
    ''' </summary>
    Public ReadOnly Text As String
    ''' <summary>
    ''' The constructor does not set this, so it starts at 0. Nothing in this class measures the
    ''' text; any width stored here is whatever a caller assigns, and it goes stale if that caller
    ''' assigns it before the font used to draw Text is known.
    ''' </summary>
    Public TextWidth As Integer
    ''' <summary>
    ''' The constructor does not set this, so it stays Nothing until a caller assigns an array. Code
    ''' that reads it must check for Nothing, or for an empty array, before indexing.
    ''' </summary>
    Public Icons As Bitmap()

    ''' <summary>
    ''' Shared list of six commands. Each one also has its own Case in GetCommandLabel, under the
    ''' "Player:" or "View:" prefix. The array is a field rather than a constant, so every instance
    ''' sees one list, and a change to its contents at run time is seen everywhere. If a command is
    ''' added here, it should also get a Case below, or GetCommandLabel will return Nothing for it.
    ''' </summary>
    Public Shared BinaryCommands() As ApplicationCommand = New ApplicationCommand() {ApplicationCommand.GeneralToggleShuffle, ApplicationCommand.GeneralToggleRepeatMode, ApplicationCommand.PlaybackToggleReplayGain, ApplicationCommand.GeneralToggleEqualiser, _
          ApplicationCommand.GeneralToggleDsp, ApplicationCommand.ViewToggleShowUpcomingTracks}

    ''' <summary>
    ''' Takes the command and its label together, so a pair never holds one without the other. A
    ''' typical call passes the result of GetCommandLabel for the same command as textValue. No
    ''' check is made for a Nothing text, and GetCommandLabel can return Nothing for an unlisted
    ''' command.
    ''' </summary>
    Sub New(commandValue As ApplicationCommand, textValue As String)
        Command = commandValue
        Text = textValue
    End Sub
    ''' <summary>
    ''' Overrides the default Object.ToString, which would give the type name. List controls that
    ''' display objects by calling ToString therefore show the label itself, and sorting or
    ''' searching by that string works on the label text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Text
    End Function

    ''' <summary>
    ''' Maps one command to its label through a single Select Case. The result is whatever
    ''' Localisation.GetTranslation returns for the key given in the first argument. The second
    ''' argument is the English wording written beside that key. Each label starts with a category
    ''' such as "Edit:", "Playback:" or "View:", so labels sort into groups by text. That prefix
    ''' comes from the label string, not from the enum member's name.
    ''' </summary>
    Public Shared Function [GetCommandLabel](commandValue As ApplicationCommand) As String
        ' Each Case returns at once, so the first matching Case decides the label, and control
        ' never reaches the Case Else for a listed command. The order of the cases only affects
        ' reading, except where the same member is listed more than once.
        Select Case commandValue
            ' The "Edit:" group runs from here through EditCropSelectedFiles. A new Edit command
            ' needs a unique translation key as well as its wording, because the key is what the
            ' translation lookup is given.
            Case ApplicationCommand.EditSelectAll
                Return Localisation.GetTranslation("Sys.msg.EdSeAl", "Edit: Select All")
            Case ApplicationCommand.EditClickedColumn
                Return Localisation.GetTranslation("Sys.msg.EACC", "Edit: Amend Clicked Column")
            Case ApplicationCommand.EditProperties
                Return Localisation.GetTranslation("Sys.msg.EAFT", "Edit: Edit Tags")
            Case ApplicationCommand.EditSave
                Return Localisation.GetTranslation("Sys.msg.EdSave", "Edit: Save")
            Case ApplicationCommand.EditSaveGotoNext
                Return Localisation.GetTranslation("Sys.msg.EdSaveNe", "Edit: Save/ Goto Next")
            Case ApplicationCommand.EditUndo
                Return Localisation.GetTranslation("Sys.msg.EUndoC", "Edit: Undo Tag Changes")
            Case ApplicationCommand.EditOpenTagInspector
                Return Localisation.GetTranslation("Sys.msg.EdOpeTagIns", "Edit: Inspect Tags")
            Case ApplicationCommand.EditCustomSearch
                Return Localisation.GetTranslation("Sys.msg.EdCuSe", "Edit: Custom Search")
            Case ApplicationCommand.EditHighlightingRules
                Return Localisation.GetTranslation("Sys.msg.EdHighRules", "Edit: Highlighting Rules")
            Case ApplicationCommand.EditPreferences
                Return Localisation.GetTranslation("Sys.msg.ECMP", "Edit: Configure MusicBee Preferences")
            Case ApplicationCommand.EditTimestamp
                Return Localisation.GetTranslation("Sys.msg.EITiSL", "Edit: Insert Timestamp in Synchronised Lyrics")
            Case ApplicationCommand.EditCopy
                Return Localisation.GetTranslation("Sys.msg.EdCopTagOn", "Edit: Copy Tags and Artwork Only")
            Case ApplicationCommand.EditCopyAll
                Return Localisation.GetTranslation("Sys.msg.EdCopTagAll", "Edit: Copy Tags, Artwork, Play Counters and Rating")
            Case ApplicationCommand.EditPaste
                Return Localisation.GetTranslation("Sys.msg.EdCopPast", "Edit: Paste Copied Tags")
            Case ApplicationCommand.EditCropSelectedFiles
                Return Localisation.GetTranslation("Sys.msg.EdCropSe", "Edit: Crop to Selected Files")
            ' The "File:" group. It includes GeneralReloadHard and ToolsRescan, whose enum names
            ' start with other words, so a label's category cannot be inferred from the member
            ' name. For example, ToolsRescan is shown as "File: Rescan Selected Files".
            Case ApplicationCommand.FileScanNewMedia
                Return Localisation.GetTranslation("Sys.msg.FSfNM", "File: Scan Folders for New Files")
            Case ApplicationCommand.GeneralReloadHard
                Return Localisation.GetTranslation("Sys.msg.GeRe2", "File: Rescan Monitored Folders")
            Case ApplicationCommand.ToolsRescan
                Return Localisation.GetTranslation("Sys.msg.GeResFiTa", "File: Rescan Selected Files")
            Case ApplicationCommand.FileOpenUrl
                Return Localisation.GetTranslation("Sys.msg.FOFoU", "File: Open File or Stream")
            ' The "General:" group starts here and continues until the Multimedia cases.
            ' FileOpenWindowsExplorer, further down, is also labelled "General:" despite its File
            ' prefix.
            Case ApplicationCommand.GeneralResetFilters
                Return Localisation.GetTranslation("Sys.msg.GenResFil", "General: Reset Search and Browse Filters")
            Case ApplicationCommand.GeneralGoBack
                Return Localisation.GetTranslation("Sys.msg.GenNavBac", "General: Navigate Back")
            Case ApplicationCommand.GeneralGoBack
                Return Localisation.GetTranslation("Sys.msg.GenNavBac", "General: Navigate Back")
            Case ApplicationCommand.GeneralGoForward
                Return Localisation.GetTranslation("Sys.msg.GenNavFor", "General: Navigate Forward")
            Case ApplicationCommand.GeneralGotoSearch
                Return Localisation.GetTranslation("Sys.msg.GGTSB", "General: Goto Text Search Box")
            Case ApplicationCommand.GeneralGotoNowPlayingTrack
                ' A doubled quote inside a Visual Basic string literal produces one quote
                ' character. The English wording therefore ends with the words Playing Tracks List
                ' wrapped in literal quotes.
                Return Localisation.GetTranslation("Sys.msg.GGPTiNPL", "General: Goto Playing Track in ""Playing Tracks List""")
            Case ApplicationCommand.GeneralLocateInCurrentNowPlayingTrack
                Return Localisation.GetTranslation("Sys.msg.GFPTiCT", "General: Goto Playing Track at Source")
            Case ApplicationCommand.GeneralLocateSelectedTrack
                Return Localisation.GetTranslation("Sys.msg.GLSTiLib", "General: Locate Selected Track in Library")
            Case ApplicationCommand.FileOpenWindowsExplorer
                Return Localisation.GetTranslation("Sys.msg.GLSTiWE", "General: Locate Selected Track in Windows Explorer")
            Case ApplicationCommand.GeneralLocateInComputerSelectedTrack
                Return Localisation.GetTranslation("Sys.msg.GLSTinCN", "General: Locate Selected Track in Computer Node")
            Case ApplicationCommand.GeneralReload
                Return Localisation.GetTranslation("Sys.msg.GeRe", "General: Refresh")
            Case ApplicationCommand.GeneralRestart
                Return Localisation.GetTranslation("Sys.msg.GeRestart", "General: Restart MusicBee")
            Case ApplicationCommand.GeneralExitApplication
                Return Localisation.GetTranslation("Sys.msg.GeExMu", "General: Exit MusicBee")
            Case ApplicationCommand.GeneralActivateAutoShutdown
                Return Localisation.GetTranslation("Sys.msg.GeAcAu", "General: Activate Auto-Shutdown")
            Case ApplicationCommand.GeneralToggleSearchScope
                Return Localisation.GetTranslation("Sys.msg.GTSeEntLib", "General: Toggle Search Entire Library")
            ' The Multimedia commands are separate enum members from the Playback ones below. For
            ' example, MultiMediaPlayPause and PlaybackPlayPause have different keys and labels,
            ' so a user can tell them apart in a list even though both mention Play/Pause.
            Case ApplicationCommand.MultiMediaNext
                Return Localisation.GetTranslation("Sys.msg.MuNe", "Multimedia: Next")
            Case ApplicationCommand.MultiMediaPlayPause
                Return Localisation.GetTranslation("Sys.msg.MuPl", "Multimedia: Play/Pause")
            Case ApplicationCommand.MultiMediaPrevious
                Return Localisation.GetTranslation("Sys.msg.MuPr", "Multimedia: Previous")
            Case ApplicationCommand.MultiMediaStop
                Return Localisation.GetTranslation("Sys.msg.MuSt", "Multimedia: Stop")
            ' "Now Playing:" and "Now Playing List:" are distinct prefixes, so NowPlayingBookmark
            ' sorts apart from the two list-clearing commands.
            Case ApplicationCommand.NowPlayingBookmark
                Return Localisation.GetTranslation("Sys.msg.NPSEBmk", "Now Playing: Start/ End Bookmark")
            Case ApplicationCommand.NowPlayingListClear
                Return Localisation.GetTranslation("Sys.msg.NPLC", "Now Playing List: Clear")
            Case ApplicationCommand.NowPlayingListClearBefore
                Return Localisation.GetTranslation("Sys.msg.NPLCBST", "Now Playing List: Clear Before Selected Track")
            ' The "Playback:" group. Commands that queue or play selected tracks, such as
            ' PlaybackPlayNext and PlaybackPlayLast, also live here, and PlaybackPlayNext is
            ' worded as "Queue Next" rather than "Play Next".
            Case ApplicationCommand.PlaybackNextTrack
                Return Localisation.GetTranslation("Sys.msg.PPNT", "Playback: Play Next Track")
            Case ApplicationCommand.PlaybackJumpToRandom
                Return Localisation.GetTranslation("Sys.msg.PRTrack", "Playback: Play Random Track")
            Case ApplicationCommand.PlaybackNextAlbum
                Return Localisation.GetTranslation("Sys.msg.PPNA", "Playback: Play Next Album")
            Case ApplicationCommand.PlaybackPlayPause
                Return Localisation.GetTranslation("Sys.msg.PlPl", "Playback: Play/Pause")
            Case ApplicationCommand.PlaybackPreviousTrack
                Return Localisation.GetTranslation("Sys.msg.PlPrTr", "Playback: Previous Track")
            Case ApplicationCommand.PlaybackPreviousAlbum
                Return Localisation.GetTranslation("Sys.msg.PlPrAl", "Playback: Previous Album")
            ' The skip amounts, 5 seconds for the small skips and 1 minute for the large ones,
            ' exist only in the label text here. Nothing in this class ties them to the distance
            ' actually skipped, so if that distance changes, the wording and its translation keys
            ' must be updated by hand.
            Case ApplicationCommand.PlaybackSkipBack
                Return Localisation.GetTranslation("Sys.msg.PSB5s", "Playback: Skip Back 5 seconds")
            Case ApplicationCommand.PlaybackSkipForward
                Return Localisation.GetTranslation("Sys.msg.PSF5s", "Playback: Skip Forward 5 seconds")
            Case ApplicationCommand.PlaybackLargeSkipBack
                Return Localisation.GetTranslation("Sys.msg.PSB1m", "Playback: Skip Back 1 minute")
            Case ApplicationCommand.PlaybackLargeSkipForward
                Return Localisation.GetTranslation("Sys.msg.PSF1m", "Playback: Skip Forward 1 minute")
            Case ApplicationCommand.PlaybackStop
                Return Localisation.GetTranslation("Sys.msg.PlSt", "Playback: Stop")
            Case ApplicationCommand.PlaybackStopAfterCurrent
                Return Localisation.GetTranslation("Sys.msg.PSAC", "Playback: Stop After Current")
            Case ApplicationCommand.PlaybackPlayNow
                Return Localisation.GetTranslation("Sys.msg.PlPlNo", "Playback: Play Now")
            Case ApplicationCommand.PlaybackPlayNext
                Return Localisation.GetTranslation("Sys.msg.PlQuNe", "Playback: Queue Next")
            Case ApplicationCommand.PlaybackPlayLast
                Return Localisation.GetTranslation("Sys.msg.PlQuLa", "Playback: Queue Last")
            Case ApplicationCommand.PlaybackToggleSkip
                Return Localisation.GetTranslation("Sys.msg.PTST", "Playback: Skip Selected Tracks")
            Case ApplicationCommand.PlaybackStartAutoDj
                Return Localisation.GetTranslation("Sys.msg.PlStAu", "Playback: Start/Stop Auto-DJ")
            Case ApplicationCommand.PlaybackPlayAllShuffled
                Return Localisation.GetTranslation("Sys.msg.PPLS", "Playback: Play Library Shuffled")
            ' The "Player:" group begins with GeneralToggleShuffle and GeneralToggleRepeatMode,
            ' two of the six members of BinaryCommands. The other members are
            ' PlaybackToggleReplayGain, GeneralToggleEqualiser and GeneralToggleDsp, also in this
            ' group, and ViewToggleShowUpcomingTracks in the View group.
            Case ApplicationCommand.GeneralToggleShuffle
                Return Localisation.GetTranslation("Sys.msg.PTSM", "Player: Toggle Shuffle Mode")
            Case ApplicationCommand.GeneralToggleRepeatMode
                Return Localisation.GetTranslation("Sys.msg.PTRM", "Player: Toggle Repeat Mode")
            Case ApplicationCommand.PlaybackToggleReplayGain
                Return Localisation.GetTranslation("Sys.msg.PRGT", "Player: Replay Gain Toggle")
            Case ApplicationCommand.PlaybackReplayGainAlbum
                Return Localisation.GetTranslation("Sys.msg.PRGA", "Player: Replay Gain Album")
            Case ApplicationCommand.PlaybackReplayGainSmart
                Return Localisation.GetTranslation("Sys.msg.PRGS", "Player: Replay Gain Smart")
            ' The key ends in ".2" because the same stem is already used by
            ' PlaybackToggleReplayGain above. Keys must stay distinct, or both commands would get
            ' the same translation. The rating cases below use the same suffix pattern, for
            ' example "Sys.msg.RST1s" for 1 star and "Sys.msg.RST1s.2" for 1.5 stars.
            Case ApplicationCommand.PlaybackReplayGainTrack
                Return Localisation.GetTranslation("Sys.msg.PRGT.2", "Player: Replay Gain Track")
            Case ApplicationCommand.PlaybackVolumeMute
                Return Localisation.GetTranslation("Sys.msg.PVMO", "Player: Volume Mute On/Off")
            Case ApplicationCommand.PlaybackVolumeDown
                Return Localisation.GetTranslation("Sys.msg.PlVoDo", "Player: Volume Down")
            Case ApplicationCommand.PlaybackVolumeUp
                Return Localisation.GetTranslation("Sys.msg.PlVoUp", "Player: Volume Up")
            Case ApplicationCommand.GeneralToggleEqualiser
                Return Localisation.GetTranslation("Sys.msg.PlToEqua", "Player: Toggle Equaliser On/Off")
            Case ApplicationCommand.GeneralToggleDsp
                Return Localisation.GetTranslation("Sys.msg.PlToDSP", "Player: Toggle DSP On/Off")
            ' TickDown and TickUp change the rating in half-star steps, per their labels. The
            ' fixed ratings follow, where the digits in a member name give the star count with an
            ' implied decimal point. For example, RatingSelectedFiles25 is labelled 2.5 stars and
            ' RatingSelectedFiles05 is labelled 0.5 stars.
            Case ApplicationCommand.RatingSelectedFilesTickDown
                Return Localisation.GetTranslation("Sys.msg.RST0sD", "Rating Selected Tracks: 0.5 stars Down")
            Case ApplicationCommand.RatingSelectedFilesTickUp
                Return Localisation.GetTranslation("Sys.msg.RST0sU", "Rating Selected Tracks: 0.5 stars Up")
            ' RatingSelectedFiles0 ("No stars") and RatingSelectedFilesNone ("Unrated") are
            ' separate members with separate keys. Merging them would make two different commands
            ' show the same label.
            Case ApplicationCommand.RatingSelectedFiles0
                Return Localisation.GetTranslation("Sys.msg.RSTNs", "Rating Selected Tracks: No stars")
            Case ApplicationCommand.RatingSelectedFiles05
                Return Localisation.GetTranslation("Sys.msg.RST0s", "Rating Selected Tracks: 0.5 stars")
            Case ApplicationCommand.RatingSelectedFiles1
                Return Localisation.GetTranslation("Sys.msg.RST1s", "Rating Selected Tracks: 1 star")
            Case ApplicationCommand.RatingSelectedFiles15
                Return Localisation.GetTranslation("Sys.msg.RST1s.2", "Rating Selected Tracks: 1.5 stars")
            Case ApplicationCommand.RatingSelectedFiles2
                Return Localisation.GetTranslation("Sys.msg.RST2s", "Rating Selected Tracks: 2 stars")
            Case ApplicationCommand.RatingSelectedFiles25
                Return Localisation.GetTranslation("Sys.msg.RST2s.2", "Rating Selected Tracks: 2.5 stars")
            Case ApplicationCommand.RatingSelectedFiles3
                Return Localisation.GetTranslation("Sys.msg.RST3s", "Rating Selected Tracks: 3 stars")
            Case ApplicationCommand.RatingSelectedFiles35
                Return Localisation.GetTranslation("Sys.msg.RST3s.2", "Rating Selected Tracks: 3.5 stars")
            Case ApplicationCommand.RatingSelectedFiles4
                Return Localisation.GetTranslation("Sys.msg.RST4s", "Rating Selected Tracks: 4 stars")
            Case ApplicationCommand.RatingSelectedFiles45
                Return Localisation.GetTranslation("Sys.msg.RST4s.2", "Rating Selected Tracks: 4.5 stars")
            Case ApplicationCommand.RatingSelectedFiles5
                Return Localisation.GetTranslation("Sys.msg.RST5s", "Rating Selected Tracks: 5 stars")
            Case ApplicationCommand.RatingSelectedFilesNone
                Return Localisation.GetTranslation("Sys.msg.RSTU", "Rating Selected Tracks: Unrated")
            ' The translation key contains an opening parenthesis. Keys are plain strings passed
            ' to the lookup, so the character needs no escaping. It must be copied exactly,
            ' though, because a changed key no longer matches its stored translation.
            Case ApplicationCommand.RatingSelectedFilesToggleLove
                Return Localisation.GetTranslation("Sys.msg.RSTTL(L", "Rating Selected Tracks: Toggle Love (on Last.fm)")
            ' This block mirrors the selected-tracks rating block above, member for member, with
            ' "Now Playing" in place of "Selected Tracks". A new rating step added to one block
            ' should be added to the other as well, each with its own key.
            Case ApplicationCommand.RatingNowPlayingTickDown
                Return Localisation.GetTranslation("Sys.msg.RNP0sD", "Rating Now Playing: 0.5 stars Down")
            Case ApplicationCommand.RatingNowPlayingTickUp
                Return Localisation.GetTranslation("Sys.msg.RNP0sU", "Rating Now Playing: 0.5 stars Up")
            Case ApplicationCommand.RatingNowPlaying0
                Return Localisation.GetTranslation("Sys.msg.RNPNs", "Rating Now Playing: No stars")
            Case ApplicationCommand.RatingNowPlaying05
                Return Localisation.GetTranslation("Sys.msg.RNP0s", "Rating Now Playing: 0.5 stars")
            Case ApplicationCommand.RatingNowPlaying1
                Return Localisation.GetTranslation("Sys.msg.RNP1s", "Rating Now Playing: 1 star")
            Case ApplicationCommand.RatingNowPlaying15
                Return Localisation.GetTranslation("Sys.msg.RNP1s.2", "Rating Now Playing: 1.5 stars")
            Case ApplicationCommand.RatingNowPlaying2
                Return Localisation.GetTranslation("Sys.msg.RNP2s", "Rating Now Playing: 2 stars")
            Case ApplicationCommand.RatingNowPlaying25
                Return Localisation.GetTranslation("Sys.msg.RNP2s.2", "Rating Now Playing: 2.5 stars")
            Case ApplicationCommand.RatingNowPlaying3
                Return Localisation.GetTranslation("Sys.msg.RNP3s", "Rating Now Playing: 3 stars")
            Case ApplicationCommand.RatingNowPlaying35
                Return Localisation.GetTranslation("Sys.msg.RNP3s.2", "Rating Now Playing: 3.5 stars")
            Case ApplicationCommand.RatingNowPlaying4
                Return Localisation.GetTranslation("Sys.msg.RNP4s", "Rating Now Playing: 4 stars")
            Case ApplicationCommand.RatingNowPlaying45
                Return Localisation.GetTranslation("Sys.msg.RNP4s.2", "Rating Now Playing: 4.5 stars")
            Case ApplicationCommand.RatingNowPlaying5
                Return Localisation.GetTranslation("Sys.msg.RNP5s", "Rating Now Playing: 5 stars")
            Case ApplicationCommand.RatingNowPlayingNone
                Return Localisation.GetTranslation("Sys.msg.RNPU", "Rating Now Playing: Unrated")
            Case ApplicationCommand.RatingNowPlayingToggleLove
                Return Localisation.GetTranslation("Sys.msg.RNPTL(L", "Rating Now Playing: Toggle Love (on Last.fm)")
            ' The "Send To:" group. Clipboard and external-application commands come in a
            ' selected-files form and a now-playing form, each with its own key. The two clipboard
            ' keys differ only in the final letter after the parenthesis.
            Case ApplicationCommand.SendToAutoDj
                Return Localisation.GetTranslation("Sys.msg.STAutoDj", "Send To: Auto-DJ")
            Case ApplicationCommand.SendToClipboard
                Return Localisation.GetTranslation("Sys.msg.STC(f", "Send To: Clipboard (selected files)")
            Case ApplicationCommand.SendToClipboardNowPlaying
                Return Localisation.GetTranslation("Sys.msg.STC(p", "Send To: Clipboard (now playing)")
            Case ApplicationCommand.SendToExternalTool1, ApplicationCommand.SendToExternalTool2, ApplicationCommand.SendToExternalTool3, ApplicationCommand.SendToExternalTool4, ApplicationCommand.SendToExternalTool5, ApplicationCommand.SendToExternalTool6, ApplicationCommand.SendToExternalTool7, ApplicationCommand.SendToExternalTool8
                ' The number in brackets is the command's offset from SendToExternalTool1 plus
                ' one, so SendToExternalTool1 to SendToExternalTool8 must stay consecutive
                ' and ascending in ApplicationCommand. For example, if SendToExternalTool1 were
                ' 40, then SendToExternalTool3 at 42 gives 42 - 40 + 1 = 3 and the label ends
                ' in " [3]". If another member were inserted between them, the later services
                ' would show wrong numbers. The " [n]" suffix is added after translation, so every
                ' language gets the same bracketed digit.
                Return Localisation.GetTranslation("Sys.msg.STEA(f", "Send To: External Application (selected files)") & " [" & CStr(commandValue - ApplicationCommand.SendToExternalTool1 + 1) & "]"
            ' The now-playing external-application command has a single member, so its label gets
            ' no bracketed number, unlike the eight selected-files variants handled just above.
            Case ApplicationCommand.SendToExternalServiceNowPlaying
                Return Localisation.GetTranslation("Sys.msg.STEA(p", "Send To: External Application (now playing)")
            Case ApplicationCommand.SendToLibrary
                Return Localisation.GetTranslation("Sys.msg.SeToLi", "Send To: Library")
            Case ApplicationCommand.SendToInbox
                Return Localisation.GetTranslation("Sys.msg.SeToIn", "Send To: Inbox")
            Case ApplicationCommand.SendToOrganisedFolder
                Return Localisation.GetTranslation("Sys.msg.SeToOrgFolM", "Send To: Move to Organised Folder")
            Case ApplicationCommand.SendToOrganisedFolderCopy
                Return Localisation.GetTranslation("Sys.msg.SeToOrgFolC", "Send To: Copy to Organised Folder")
            Case ApplicationCommand.SendToActivePlaylist
                Return Localisation.GetTranslation("Sys.msg.SendToAcPlay", "Send To: Active Playlist")
            Case ApplicationCommand.SendToActiveDevice
                Return Localisation.GetTranslation("Sys.msg.SendToAcDev", "Send To: Active Device")
            ' The "Tabs:" group is made of File-prefixed enum members. The label prefix, not the
            ' member name, decides where these sort among the other labels.
            Case ApplicationCommand.FileNewTab
                Return Localisation.GetTranslation("Sys.msg.TCNT", "Tabs: Create New Tab")
            Case ApplicationCommand.FileCloseTab
                Return Localisation.GetTranslation("Sys.msg.TaClTa", "Tabs: Close Tab")
            Case ApplicationCommand.FileNewPlaylistInTab
                Return Localisation.GetTranslation("Sys.msg.TCPiaNT", "Tabs: Create Playlist in a New Tab")
            ' The "Tools:" group. ToolsFindArtwork is labelled "Download Artwork", so the wording
            ' differs from the member name. Search by enum member, not by label text, when
            ' locating the command a label belongs to.
            Case ApplicationCommand.ToolsTagSearchAndReplace
                Return Localisation.GetTranslation("Sys.msg.TSaR", "Tools: Search and Replace")
            Case ApplicationCommand.ToolsFindArtwork
                Return Localisation.GetTranslation("Sys.msg.TooDwnArt", "Tools: Download Artwork")
            Case ApplicationCommand.ToolsAutoNumber
                Return Localisation.GetTranslation("Sys.msg.ToAuTr", "Tools: Auto-Number Tracks")
            Case ApplicationCommand.ToolsAutoOrganise
                Return Localisation.GetTranslation("Sys.msg.ToAuFi", "Tools: Organise Files")
            Case ApplicationCommand.ToolsAutoTagAlbum
                Return Localisation.GetTranslation("Sys.msg.TAbA", "Tools: Auto-Tag by Album")
            ' The five Auto-Tag by Track variants share the prefix "Tools: Auto-Tag by Track - ".
            ' Each has its own key, so the shared text is translated separately in each, not
            ' composed from parts.
            Case ApplicationCommand.ToolsAutoTagAll
                Return Localisation.GetTranslation("Sys.msg.TAbT-UT", "Tools: Auto-Tag by Track - Update Tags")
            Case ApplicationCommand.ToolsAutoTagMissingTags
                Return Localisation.GetTranslation("Sys.msg.TAbT-UMT", "Tools: Auto-Tag by Track - Update Missing Tags")
            Case ApplicationCommand.ToolsAutoTagMissingPictures
                Return Localisation.GetTranslation("Sys.msg.TAbT-UMAP", "Tools: Auto-Tag by Track - Update Missing Album Pictures")
            Case ApplicationCommand.ToolsAutoTagUsingTagCloud
                Return Localisation.GetTranslation("Sys.msg.TAbT-OuLTC", "Tools: Auto-Tag by Track - Overwrite using Last.fm Tag Cloud")
            Case ApplicationCommand.ToolsAutoTagInfer
                Return Localisation.GetTranslation("Sys.msg.TAbT-IfF", "Tools: Auto-Tag by Track - Infer Tags from Filename")
            Case ApplicationCommand.ToolsConvertFormat
                Return Localisation.GetTranslation("Sys.msg.ToCoFo", "Tools: Convert Format")
            Case ApplicationCommand.ToolsAnalyseVolume
                Return Localisation.GetTranslation("Sys.msg.ToAnVo", "Tools: Analyse Volume")
            Case ApplicationCommand.ToolsUndoLevelVolume
                Return Localisation.GetTranslation("Sys.msg.TUVL", "Tools: Undo Volume Leveling")
            Case ApplicationCommand.ToolsRipCd
                Return Localisation.GetTranslation("Sys.msg.ToRiCD", "Tools: Rip CD")
            Case ApplicationCommand.ToolsSyncPlayCountLastFm
                Return Localisation.GetTranslation("Sys.msg.TSPCtL", "Tools: Synchronise Play Count to Last.fm")
            Case ApplicationCommand.ToolsLocateMissingFiles
                Return Localisation.GetTranslation("Sys.msg.TLocMFil", "Tools: Locate Missing Files")
            ' A single command covers both starting and cancelling a download, so one label names
            ' both actions, separated by a slash.
            Case ApplicationCommand.WebDownloadNow
                Return Localisation.GetTranslation("Sys.msg.WDCD", "Web: Download/ Cancel Download")
            ' The "View:" group runs to the end of the Select. It includes GeneralShowMainPanel.
            ' Several View labels are worded differently from their members: ViewResetTrackBrowser
            ' is "Toggle Show Column Browser", ViewFilesToEdit is "Show Tag Manager",
            ' ViewToggleMicroPlayer is "Show Compact Player" and ViewJumpList is "Show Now Playing
            ' Assistant".
            Case ApplicationCommand.ViewApplicationMinimise
                Return Localisation.GetTranslation("Sys.msg.ViApMi", "View: Application Minimise/ Restore")
            Case ApplicationCommand.GeneralShowMainPanel
                Return Localisation.GetTranslation("Sys.msg.ViApRe", "View: Show Main Player")
            Case ApplicationCommand.ViewLayoutArtwork
                Return Localisation.GetTranslation("Sys.msg.VPLA", "View: Panel Layout: Album Covers")
            Case ApplicationCommand.ViewLayoutArtists
                Return Localisation.GetTranslation("Sys.msg.VPLArti", "View: Panel Layout: Artists")
            Case ApplicationCommand.ViewLayoutAlbumAndTracks
                Return Localisation.GetTranslation("Sys.msg.VPLAaT", "View: Panel Layout: Album and Tracks")
            Case ApplicationCommand.ViewLayoutTrackDetails
                Return Localisation.GetTranslation("Sys.msg.VPLTD", "View: Panel Layout: Track Details")
            Case ApplicationCommand.ViewEqualiser
                Return Localisation.GetTranslation("Sys.msg.ViShEq", "View: Toggle Show Equaliser")
            Case ApplicationCommand.ViewToggleNowPlayingBar
                Return Localisation.GetTranslation("Sys.msg.VTPlTBar", "View: Toggle Show Now Playing Bar")
            Case ApplicationCommand.ViewResetTrackBrowser
                Return Localisation.GetTranslation("Sys.msg.ViShTrBrow", "View: Toggle Show Column Browser")
            Case ApplicationCommand.ViewResetThumbBrowser
                Return Localisation.GetTranslation("Sys.msg.ViShThbBrow", "View: Toggle Show Thumbnail Browser")
            Case ApplicationCommand.ViewLyricsFloating
                Return Localisation.GetTranslation("Sys.msg.VSLiFW", "View: Show Lyrics in Floating Window")
            Case ApplicationCommand.ViewNowPlayingNotification
                Return Localisation.GetTranslation("Sys.msg.VSNPN", "View: Show Now Playing Notification")
            Case ApplicationCommand.ViewNowPlayingTrackFinder
                Return Localisation.GetTranslation("Sys.msg.VSNPTF", "View: Show Now Playing Track Finder")
            Case ApplicationCommand.ViewToggleLockDown
                Return Localisation.GetTranslation("Sys.msg.VTLM", "View: Toggle Lockdown Mode")
            Case ApplicationCommand.ViewToggleShowHeaderBar
                Return Localisation.GetTranslation("Sys.msg.VTogShHB", "View: Toggle Show Header Bar")
            Case ApplicationCommand.ViewToggleLeftPanel
                Return Localisation.GetTranslation("Sys.msg.VTSLPan", "View: Toggle Show Left Panel")
            Case ApplicationCommand.ViewToggleRightPanel
                Return Localisation.GetTranslation("Sys.msg.VTSRPan", "View: Toggle Show Right Panel")
            ' ViewToggleShowUpcomingTracks is the one BinaryCommands member that is labelled under
            ' "View:" rather than "Player:".
            Case ApplicationCommand.ViewToggleShowUpcomingTracks
                Return Localisation.GetTranslation("Sys.msg.VTSRUpcTr", "View: Toggle Show Upcoming Tracks")
            Case ApplicationCommand.ViewToggleVisualiser
                Return Localisation.GetTranslation("Sys.msg.VSSVis", "View: Show Visualiser")
            Case ApplicationCommand.ViewVisualiserToggleFullScreen
                Return Localisation.GetTranslation("Sys.msg.VSSVisMax", "View: Show Visualiser Full Screen")
            Case ApplicationCommand.ViewFilesToEdit
                Return Localisation.GetTranslation("Sys.msg.VSTM", "View: Show Tag Manager")
            Case ApplicationCommand.ViewToggleMiniPlayer
                Return Localisation.GetTranslation("Sys.msg.VSMP", "View: Show Mini Player")
            Case ApplicationCommand.ViewToggleMicroPlayer
                Return Localisation.GetTranslation("Sys.msg.VSCP", "View: Show Compact Player")
            Case ApplicationCommand.ViewJumpList
                Return Localisation.GetTranslation("Sys.msg.VSNPA", "View: Show Now Playing Assistant")
            Case ApplicationCommand.ViewDecreaseLyricsFont
                Return Localisation.GetTranslation("Sys.msg.VLFD", "View: Lyrics Font Decrease")
            Case ApplicationCommand.ViewIncreaseLyricsFont
                Return Localisation.GetTranslation("Sys.msg.VLFI", "View: Lyrics Font Increase")
            Case ApplicationCommand.ViewShowFullSizeArtwork
                Return Localisation.GetTranslation("Sys.msg.VShowPic", "View: Show Artwork")
            Case ApplicationCommand.ViewPauseArtworkRotation
                Return Localisation.GetTranslation("Sys.msg.VSRARot", "View: Suspend/ Resume Artwork Rotation")
            ' Any command without a Case, including every member added to ApplicationCommand later
            ' but not listed here, gets Nothing rather than a fallback text such as the member
            ' name. Callers must test for Nothing before using the result, for example before
            ' passing it as the text of a new CommandLabelPair.
            Case Else
                Return Nothing
        End Select
    End Function
End Class
