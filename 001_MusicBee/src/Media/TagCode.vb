' Assigns a fixed one-byte code to each track field, file property, status column and pseudo
' field, and attaches caption and layout data to many of them. Captions use the Description
' attribute from System.ComponentModel, alongside width, minimum width, maximum width and data
' format attributes. Comments group the members into file information, general metadata, virtual
' metadata and codes with no table field. Every value is written out and the numbers don't follow
' line order, so the position of a line carries no meaning; only its number does.
Imports System.ComponentModel

Namespace Media
''' <summary>
''' The enum is backed by Byte, so every code must lie between 0 and 255. The highest code in use is
''' 243, which leaves 244 to 255 free. Moving a line leaves its code unchanged, but editing a number
''' changes it. Not every byte has a name: 69, 77 and 90 are skipped. Casting such a byte to TagCode
''' still succeeds in .NET and gives a value with no member name.
''' </summary>
Friend Enum TagCode As Byte
    ''' <summary>
    ''' Zero is the default of any TagCode variable, field or array element that was never assigned,
    ''' so an unset code reads as None.
    ''' </summary>
    <Description("")> None = 0

    'File Info
    FileTempId = 1
    <DisplayWidth(150)> <Description("URL")> FileUrl = 2
    <DisplayWidth(150)> <Description("Filename")> FileName = 3
    <DataFormat(DataType.Enum), DisplayWidth(60)> <Description("Kind")> FileKind = 4
    <DisplayWidth(45)> <Description("Format")> FileFormat = 5
    <Description("Tag Version"), DisplayWidth(60)> FileTagVersion = 6
    <MinimumDisplayWidth(45), DataFormat(DataType.Number), DisplayWidth(55)> <Description("Size")> FileSize = 7
    <DisplayWidth(70), Description("Channels"), DataFormat(DataType.Enum)> FileChannels = 8
    <DisplayWidth(60), Description("Sample Rate"), DataFormat(DataType.Number)> FileSampleRate = 9
    <Description("Bitrate"), DisplayWidth(65), DataFormat(DataType.Number)> FileBitrate = 10
    <Description("Date Modified"), DataFormat(DataType.Date), DisplayWidth(75)> FileDateModified = 11
    <Description("Date Added"), DisplayWidth(75), MinimumDisplayWidth(55), DataFormat(DataType.Date)> FileDateAdded = 12
    <Description("Last Played"), DataFormat(DataType.Date), DisplayWidth(75)> FileLastPlayed = 13
    <Description("Play Count"), DataFormat(DataType.Number), DisplayWidth(45)> FilePlayCount = 14
    <DisplayWidth(45), DataFormat(DataType.Number), Description("Skip Count")> FileSkipCount = 15
    <Description("Time"), DataFormat(DataType.Time), DisplayWidth(45), MinimumDisplayWidth(37)> FileDuration = 16
    ''' <summary>
    ''' FileHeaderGain is declared among the 1 to 19 group but numbered 29. FileReplayGain, on the
    ''' next line, is 17, so numeric order and line order part here.
    ''' </summary>
    FileHeaderGain = 29
    FileReplayGain = 17
    FileCueSheet = 18
    FileDuplicateFlag = 19
    ''' <summary>
    ''' FileTickedFlag is numbered 127, well outside its group's range. Its width, minimum width and
    ''' maximum width attributes all carry the same number, 17.
    ''' </summary>
    <Description("~tick~"), DataFormat(DataType.Boolean), DisplayWidth(17), MinimumDisplayWidth(17), MaximumDisplayWidth(17)> FileTickedFlag = 127
    <Description("Encoding Quality"), DataFormat(DataType.Number), DisplayWidth(45)> FileEncodingQuality = 24
    <MinimumDisplayWidth(7), DisplayWidth(13), MaximumDisplayWidth(80)> <Description("Highlight")> Highlight = 25
    FileMimeType = 26
    FilePersistentId = 27
    <Description("DL"), DisplayWidth(22), MaximumDisplayWidth(22), MinimumDisplayWidth(22)> FileDownloadUrl = 28
    <Description("GUID")> FileGuid = 36
    ''' <summary>
    ''' StatusAlert's Description is a single space, not an empty string. A test for an empty
    ''' caption doesn't match it, but one that trims the text first does.
    ''' </summary>
    <MaximumDisplayWidth(16), MinimumDisplayWidth(15), DisplayWidth(16)> <Description(" ")> StatusAlert = 20
    <MinimumDisplayWidth(120), MaximumDisplayWidth(120), Description("Progress"), DisplayWidth(120)> StatusDownloadProgress = 21
    <Description("Save To"), DisplayWidth(80)> StatusDownloadSaveTo = 22
    <Description("Status"), MinimumDisplayWidth(85), DisplayWidth(85)> StatusDownload = 23

    'General Metadata
    <DisplayWidth(110)> Album = 30
    <DisplayWidth(135), Description("Album Artist")> AlbumArtist = 31
    <DisplayWidth(120)> Artist = 32
    ArtistPeople = 33
    ''' <summary>
    ''' This Description differs from AlbumArtist's only by a trailing space, so the two members
    ''' have distinct caption strings. Trimming both would make them equal.
    ''' </summary>
    <DisplayWidth(135), Description("Album Artist ")> AlbumArtistTagged = 34
    ''' <summary>
    ''' Both members sit out of numeric order: ArtistAndTitle is 39, declared before TrackAndTitle
    ''' at 38.
    ''' </summary>
    <Description("Artist & Title"), DisplayWidth(250)> ArtistAndTitle = 39
    <Description("Track & Title"), DisplayWidth(200)> TrackAndTitle = 38
    <MinimumDisplayWidth(70), Description("Artwork"), DisplayWidth(120)> Artwork = 40
    <DataFormat(DataType.Number), Description("BPM"), DisplayWidth(30)> BeatsPerMin = 41
    <DisplayWidth(60)> Category = 42
    <DisplayWidth(135)> Composer = 43
    ComposerPeople = 89
    <DisplayWidth(150)> Comment = 44
    <DisplayWidth(135)> Conductor = 45
    ''' <summary>
    ''' The CustomN codes don't form one run. Custom1 to 5 are 46 to 50, 6 to 9 are 96 to 99, 10 to
    ''' 16 are 128 to 134, and 17 to 20 are 213 to 216. A code can't be found by adding an index to
    ''' Custom1. For example, Custom1 plus 5 is 51, which is DisableCrossfade, not Custom6.
    ''' </summary>
    <DisplayWidth(120)> Custom1 = 46
    <DisplayWidth(120)> Custom2 = 47
    <DisplayWidth(120)> Custom3 = 48
    <DisplayWidth(120)> Custom4 = 49
    <DisplayWidth(120)> Custom5 = 50
    <DisplayWidth(120)> Custom6 = 96
    <DisplayWidth(120)> Custom7 = 97
    <DisplayWidth(120)> Custom8 = 98
    <DisplayWidth(120)> Custom9 = 99
    <DisplayWidth(120)> Custom10 = 128
    <DisplayWidth(120)> Custom11 = 129
    <DisplayWidth(120)> Custom12 = 130
    <DisplayWidth(120)> Custom13 = 131
    <DisplayWidth(120)> Custom14 = 132
    <DisplayWidth(120)> Custom15 = 133
    <DisplayWidth(120)> Custom16 = 134
    <DisplayWidth(50)> DisableCrossfade = 51
    <Description("Disc#"), DisplayWidth(40), DataFormat(DataType.Number)> DiscNo = 52
    <Description("Disc-Track#"), DisplayWidth(40)> DiscAndTrackNo = 53
    <Description("Disc Count"), DataFormat(DataType.Number), DisplayWidth(40)> DiscCount = 54
    <DisplayWidth(120)> Encoder = 55
    <Description("Episode Date"), DataFormat(DataType.Date), DisplayWidth(60)> EpisodeDate = 56
    <Description("Episode Description"), DisplayWidth(200)> EpisodeDescription = 57
    <DisplayWidth(120)> EqualiserName = 58
    <DisplayWidth(130), DataFormat(DataType.Enum)> Genre = 59
    <DataFormat(DataType.Enum), DisplayWidth(100), Description("Genre Category")> GenreCategory = 60
    GenreSplits = 83
    <DisplayWidth(135), Description("Grouping"), DataFormat(DataType.Enum)> Grouping = 61
    LastFmScrobble = 91
    LastFmAuthorisationId = 37
    <DisplayWidth(135), Description("Lyricist")> Lyricist = 62
    <Description("Lyrics?"), DisplayWidth(45)> HasLyrics = 63
    <DisplayWidth(120), DataFormat(DataType.Enum)> Mood = 64
    <Description("Title"), DisplayWidth(160)> Title = 65
    <DisplayWidth(120), DataFormat(DataType.Enum)> Occasion = 66
    <MinimumDisplayWidth(15), Description("Origin"), DisplayWidth(16)> Origin = 67
    <Description("Touring"), DisplayWidth(60)> ArtistTouring = 68
    <DataFormat(DataType.Time), Description("Start"), DisplayWidth(50)> PlaybackStartTime = 70
    <Description("End"), DataFormat(DataType.Time), DisplayWidth(50)> PlaybackEndTime = 71
    <Description("Playlist"), DisplayWidth(145), DataFormat(DataType.Enum)> Playlists = 72
    <DisplayWidth(135)> Publisher = 73
    <DisplayWidth(80), DataFormat(DataType.Enum)> Quality = 74
    <MinimumDisplayWidth(75), MaximumDisplayWidth(75), DisplayWidth(75), DataFormat(DataType.Rating)> Rating = 75
    <MinimumDisplayWidth(16), DisplayWidth(36), Description("Love"), DataFormat(DataType.Enum)> RatingLoveBan = 76
    <MinimumDisplayWidth(75), Description("Album Rating"), MaximumDisplayWidth(75), DisplayWidth(75), DataFormat(DataType.Rating)> RatingAlbum = 104
    <MinimumDisplayWidth(16), Description("#"), DisplayWidth(25), DataFormat(DataType.Number)> Rank = 78
    <DataFormat(DataType.Number), Description("Random #")> Random = 79
    <DisplayWidth(25), DataFormat(DataType.Number), Description("Volume Adjustment")> RelativeVolumeAdjustment = 80
    RememberPlaybackPosition = 81
    <DisplayWidth(50)> SkipWhenShuffling = 82
    <DataFormat(DataType.Enum), Description("Keywords"), DisplayWidth(120)> Keywords = 84
    <DisplayWidth(60), DataFormat(DataType.Enum)> Tempo = 85
    <DataFormat(DataType.Number), Description("Track#"), DisplayWidth(40)> TrackNo = 86
    <DataFormat(DataType.Number), Description("Track Count"), DisplayWidth(40)> TrackCount = 87
    <DataFormat(DataType.Date), DisplayWidth(40)> Year = 88
    ''' <summary>
    ''' YearOnly is 35 while Year is 88, so they are separate codes. Year carries the Date data
    ''' format and YearOnly the Number format.
    ''' </summary>
    <DataFormat(DataType.Number), Description("Year (yyyy)"), DisplayWidth(40)> YearOnly = 35
    <Description("iTunes Compilation")> CompilationFlag = 92
    OtherTags = 93
    <DataFormat(DataType.Number), Description("Track Gain"), DisplayWidth(55)> ReplayGainTrack = 94
    <DataFormat(DataType.Number), Description("Album Gain"), DisplayWidth(55)> ReplayGainAlbum = 95

    'Virtual Metadata
    <Description(".Ext"), DisplayWidth(55)> FileExtension = 100
    <DisplayWidth(150), Description("Path")> FilePath = 106
    <Description("iTunes Podcast")> PodcastFlag = 101
    <Description("iTunes Subscription")> PodcastSubscription = 102
    <DataFormat(DataType.Enum), DisplayWidth(60), Description("Decade")> Decade = 105
    <Description("Album [Year]"), DisplayWidth(135)> AlbumAndYear = 107
    <Description("Album Unique Id")> AlbumUniqueId = 108
    ''' <summary>
    ''' The VirtualN codes are split into runs too: 109 to 113, 122 to 125, 135 to 141, 149 to 157,
    ''' 185 to 191 and 194 to 211. Virtual1 plus 5 gives 114, which is Lyrics, so mapping an index
    ''' to its code has to go through the named members.
    ''' </summary>
    <DisplayWidth(120)> Virtual1 = 109
    <DisplayWidth(120)> Virtual2 = 110
    <DisplayWidth(120)> Virtual3 = 111
    <DisplayWidth(120)> Virtual4 = 112
    <DisplayWidth(120)> Virtual5 = 113
    SynchronisedLyrics = 103
    Lyrics = 114
    <DisplayWidth(55), DataFormat(DataType.Number), Description("Artist Track Count")> ArtistTrackCount = 115
    <DisplayWidth(100), Description("Artwork Location")> ArtworkLocation = 116
    <Description("Album Track Count"), DataFormat(DataType.Number), DisplayWidth(55)> AlbumTrackCount = 117
    KeepTracksInSequence = 118
    <DataFormat(DataType.Enum), DisplayWidth(70), Description("Video Kind")> VideoKind = 119
    <DisplayWidth(100), Description("Season")> VideoSeason = 120
    <DisplayWidth(100), Description("Episode")> VideoEpisode = 121
    <DisplayWidth(120)> Virtual6 = 122
    <DisplayWidth(120)> Virtual7 = 123
    <DisplayWidth(120)> Virtual8 = 124
    <DisplayWidth(120)> Virtual9 = 125
    <DisplayWidth(120)> Virtual10 = 135
    <DisplayWidth(120)> Virtual11 = 136
    <DisplayWidth(120)> Virtual12 = 137
    <DisplayWidth(120)> Virtual13 = 138
    <DisplayWidth(120)> Virtual14 = 139
    <DisplayWidth(120)> Virtual15 = 140
    <DisplayWidth(120)> Virtual16 = 141
    <DisplayWidth(55), DataFormat(DataType.Time), Description("Album Duration")> AlbumDuration = 126
    <DisplayWidth(55), DataFormat(DataType.String), Description("Album Complete?")> AlbumComplete = 142
    <DisplayWidth(120)> Genres = 143
    <DisplayWidth(120)> Artists = 144
    <DisplayWidth(120), Description("Artists: Artist")> ArtistsWithArtistRole = 145
    <DisplayWidth(120), Description("Artists: Performer")> ArtistsWithPerformerRole = 146
    <DisplayWidth(120), Description("Artists: Guest")> ArtistsWithGuestRole = 147
    <DisplayWidth(120), Description("Artists: Remixer")> ArtistsWithRemixerRole = 148
    <DisplayWidth(120)> Virtual17 = 149
    <DisplayWidth(120)> Virtual18 = 150
    <DisplayWidth(120)> Virtual19 = 151
    <DisplayWidth(120)> Virtual20 = 152
    <DisplayWidth(120)> Virtual21 = 153
    <DisplayWidth(120)> Virtual22 = 154
    <DisplayWidth(120)> Virtual23 = 155
    <DisplayWidth(120)> Virtual24 = 156
    <DisplayWidth(120)> Virtual25 = 157
    <DataFormat(DataType.String), DisplayWidth(55), Description("Album Played?")> AlbumPlayed = 158
    <MinimumDisplayWidth(75), Description("Dimensions"), DisplayWidth(80)> PictureDimensions = 159
    <Description("Count"), DisplayWidth(40)> PictureCount = 160
    <Description("Picture Location"), DisplayWidth(150)> PictureLocation = 161
    <Description("Encoding"), DisplayWidth(60)> PictureEncoding = 162
    <Description("Sort Title"), DisplayWidth(120)> SortTitle = 163
    <Description("Sort Album"), DisplayWidth(120)> SortAlbum = 164
    <Description("Sort Album Artist"), DisplayWidth(120)> SortAlbumArtist = 165
    <Description("Sort Artist"), DisplayWidth(120)> SortArtist = 166
    <Description("Sort Composer"), DisplayWidth(120)> SortComposer = 167
    <Description("Work"), DisplayWidth(120)> Work = 168
    <Description("Movement Name"), DisplayWidth(120)> MovementName = 169
    <Description("Movement #"), DisplayWidth(40), DataFormat(DataType.Number)> MovementNo = 170
    <Description("Movement Count"), DisplayWidth(40), DataFormat(DataType.Number)> MovementCount = 171
    <Description("Show Movement"), DisplayWidth(40)> ShowMovement = 172
    <Description("Language"), DisplayWidth(40)> Language = 173
    <Description("Original Artist"), DisplayWidth(120)> OriginalArtist = 174
    <Description("Original Year"), DisplayWidth(40), DataFormat(DataType.Date)> OriginalYear = 175
    <Description("Musician Credits"), DisplayWidth(120)> MusicianCredits = 176
    <Description("Original Album"), DisplayWidth(120)> OriginalAlbum = 177
    <Description("Title (Display)"), DisplayWidth(160)> DisplayTitle = 178
    <Description("Folder Name"), DisplayWidth(110)> FolderName = 179
    <MinimumDisplayWidth(55), Description("Date Added (Album)"), DisplayWidth(75), DataFormat(DataType.Date)> AlbumDateAdded = 180
    <MinimumDisplayWidth(55), Description("Last Played (Album)"), DisplayWidth(75), DataFormat(DataType.Date)> AlbumLastPlayed = 181
    <Description("Instruments: Performers"), DisplayWidth(110)> InstrumentsPerformers = 182
    <Description("Bit Depth"), DisplayWidth(50), DataFormat(DataType.Number)> BitDepth = 183
    SaveOtherTags = 184
    <DisplayWidth(120)> Virtual26 = 185
    <DisplayWidth(120)> Virtual27 = 186
    <DisplayWidth(120)> Virtual28 = 187
    <DisplayWidth(120)> Virtual29 = 188
    <DisplayWidth(120)> Virtual30 = 189
    <DisplayWidth(120)> Virtual31 = 190
    <DisplayWidth(120)> Virtual32 = 191
    <Description("% Played"), DisplayWidth(60), DataFormat(DataType.Number)> PercentPlayed = 192
    <Description("Has PDF?"), DisplayWidth(40)> HasPdf = 193
    <DisplayWidth(120)> Virtual33 = 194
    <DisplayWidth(120)> Virtual34 = 195
    <DisplayWidth(120)> Virtual35 = 196
    <DisplayWidth(120)> Virtual36 = 197
    <DisplayWidth(120)> Virtual37 = 198
    <DisplayWidth(120)> Virtual38 = 199
    <DisplayWidth(120)> Virtual39 = 200
    <DisplayWidth(120)> Virtual40 = 201
    <DisplayWidth(120)> Virtual41 = 202
    <DisplayWidth(120)> Virtual42 = 203
    <DisplayWidth(120)> Virtual43 = 204
    <DisplayWidth(120)> Virtual44 = 205
    <DisplayWidth(120)> Virtual45 = 206
    <DisplayWidth(120)> Virtual46 = 207
    <DisplayWidth(120)> Virtual47 = 208
    <DisplayWidth(120)> Virtual48 = 209
    <DisplayWidth(120)> Virtual49 = 210
    <DisplayWidth(120)> Virtual50 = 211
    ''' <summary>
    ''' Composers (212) is a code separate from Composer (43) and ComposerPeople (89).
    ''' </summary>
    <DisplayWidth(120)> Composers = 212
    <DisplayWidth(120)> Custom17 = 213
    <DisplayWidth(120)> Custom18 = 214
    <DisplayWidth(120)> Custom19 = 215
    <DisplayWidth(120)> Custom20 = 216

    ''' <summary>
    ''' FileSizeInBytes (217) is a code separate from FileSize (7). It carries no attributes, so it
    ''' has no caption or width of its own.
    ''' </summary>
    FileSizeInBytes = 217

    <DataFormat(DataType.Enum), Description("Filter Name")> LibraryFilterName = 218

    ' Codes the program's callers name that have no field of their own in the tables (above
    ' MaxTagCode): pseudo fields of the template builder and filters, and values of devices and
    ' web services.
    AlbumArtFolderPath = 219
    ''' <summary>
    ''' From AlbumArtFolderPath at 219, the codes run without a gap to Subtitle at 243. A new member
    ''' added here takes 244 or above, up to the Byte limit of 255.
    ''' </summary>
    AlbumArtistListSplits = 220
    AlbumArtistOrArtist = 221
    AlbumType = 222
    Album_SortOrder = 223
    AnyText = 224
    ArtistArtwork = 225
    Country = 226
    EndOfField = 227
    FolderNamesRelative = 228
    FolderNamesReversed = 229
    LastSkipped = 230
    LastSynced = 231
    MB_AlbumArtist = 232
    MB_Artist = 233
    PictureStreamLink = 234
    PlayCountPerDay = 235
    PodcastCastTime = 236
    RemoteLastPlayed = 237
    RemotePlayedCount = 238
    RemoteRank = 239
    RemoteSkippedCount = 240
    SkipCountPerDay = 241
    StatusError = 242
    Subtitle = 243

    ''' <summary>
    ''' Links the music explorer can show for an artist; no file tag.
    ''' </summary>
    RelatedArtists = 219
    ''' <summary>
    ''' RelatedArtists shares 219 with AlbumArtFolderPath, and WebLink shares 220 with
    ''' AlbumArtistListSplits. In each pair the two members are the same value, so an equality test
    ''' or a Select Case on the code can't tell them apart. Converting that value back to a name may
    ''' give either member.
    ''' </summary>
    WebLink = 220
End Enum

End Namespace
