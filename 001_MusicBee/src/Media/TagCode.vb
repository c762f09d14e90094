Imports System.ComponentModel

Namespace Media
''' <summary>
''' Byte underlying type limits codes to 0–255; the highest here is 218, so 219–255 are free for new
''' codes. Converting an Integer above 255 to TagCode raises OverflowException unless integer
''' overflow checks are switched off.
''' </summary>
Friend Enum TagCode As Byte
    ''' <summary>
    ''' Zero is the value of any TagCode field that was never assigned, so None is what an unset
    ''' code reads as.
    ''' </summary>
    <Description("")> None = 0

    'File Info
    FileTempId = 1
    <Rank(150)> <Description("URL")> FileUrl = 2
    <Rank(150)> <Description("Filename")> FileName = 3
    <DataTypeAttribute(DataType.Enum), Rank(60)> <Description("Kind")> FileKind = 4
    <Rank(45)> <Description("Format")> FileFormat = 5
    <Description("Tag Version"), Rank(60)> FileTagVersion = 6
    ''' <summary>
    ''' Wherever both are given in this list, Ordinal does not exceed Rank, e.g. 45 against 55 here.
    ''' </summary>
    <Ordinal(45), DataTypeAttribute(DataType.Number), Rank(55)> <Description("Size")> FileSize = 7
    <Rank(70), Description("Channels"), DataTypeAttribute(DataType.Enum)> FileChannels = 8
    <Rank(60), Description("Sample Rate"), DataTypeAttribute(DataType.Number)> FileSampleRate = 9
    <Description("Bitrate"), Rank(65), DataTypeAttribute(DataType.Number)> FileBitrate = 10
    <Description("Date Modified"), DataTypeAttribute(DataType.Date), Rank(75)> FileDateModified = 11
    <Description("Date Added"), Rank(75), Ordinal(55), DataTypeAttribute(DataType.Date)> FileDateAdded = 12
    <Description("Last Played"), DataTypeAttribute(DataType.Date), Rank(75)> FileLastPlayed = 13
    <Description("Play Count"), DataTypeAttribute(DataType.Number), Rank(45)> FilePlayCount = 14
    <Rank(45), DataTypeAttribute(DataType.Number), Description("Skip Count")> FileSkipCount = 15
    <Description("Time"), DataTypeAttribute(DataType.Time), Rank(45), Ordinal(37)> FileDuration = 16
    ''' <summary>
    ''' Numbers do not follow declaration order: this is 29 but listed before 17. [Enum].GetValues
    ''' returns members sorted by value, not in the order written here. Moving a line keeps its
    ''' number; editing the number changes the code.
    ''' </summary>
    FileHeaderGain = 29
    FileReplayGain = 17
    FileCueSheet = 18
    FileDuplicateFlag = 19
    ''' <summary>
    ''' Sits among the file codes but is numbered 127, next to AlbumDuration (126) rather than the
    ''' other file flags.
    ''' </summary>
    <Description("~tick~"), DataTypeAttribute(DataType.Boolean), Rank(17), Ordinal(17), SortOrder(17)> FileTickedFlag = 127
    <Description("Encoding Quality"), DataTypeAttribute(DataType.Number), Rank(45)> FileEncodingQuality = 24
    ''' <summary>
    ''' The only entry where SortOrder (80) differs from Rank (13); elsewhere both are equal when
    ''' both are set.
    ''' </summary>
    <Ordinal(7), Rank(13), SortOrder(80)> <Description("Highlight")> Highlight = 25
    FileMimeType = 26
    FilePersistentId = 27
    <Description("DL"), Rank(22), SortOrder(22), Ordinal(22)> FileDownloadUrl = 28
    ''' <summary>
    ''' The description is a single space, not an empty string.
    ''' </summary>
    <SortOrder(16), Ordinal(15), Rank(16)> <Description(" ")> StatusAlert = 20
    <Ordinal(120), SortOrder(120), Description("Progress"), Rank(120)> StatusDownloadProgress = 21
    <Description("Save To"), Rank(80)> StatusDownloadSaveTo = 22
    <Description("Status"), Ordinal(85), Rank(85)> StatusDownload = 23

    'General Metadata
    <Rank(110)> Album = 30
    <Rank(135), Description("Album Artist")> AlbumArtist = 31
    <Rank(120)> Artist = 32
    ArtistPeople = 33
    ''' <summary>
    ''' The trailing space keeps this description different from AlbumArtist's "Album Artist";
    ''' removing it makes the two strings equal.
    ''' </summary>
    <Rank(135), Description("Album Artist ")> AlbumArtistTagged = 34
    <Description("Artist & Title"), Rank(250)> ArtistAndTitle = 39
    <Description("Track & Title"), Rank(200)> TrackAndTitle = 38
    <Ordinal(70), Description("Artwork"), Rank(120)> Artwork = 40
    <DataTypeAttribute(DataType.Number), Description("BPM"), Rank(30)> BeatsPerMin = 41
    <Rank(60)> Category = 42
    <Rank(135)> Composer = 43
    ComposerPeople = 89
    <Rank(150)> Comment = 44
    <Rank(135)> Conductor = 45
    <Rank(120)> Custom1 = 46
    <Rank(120)> Custom2 = 47
    <Rank(120)> Custom3 = 48
    <Rank(120)> Custom4 = 49
    <Rank(120)> Custom5 = 50
    ''' <summary>
    ''' Custom fields are not one contiguous run: 1–5 are 46–50, 6–9 are 96–99, 10–16 are 128–134
    ''' and 17–20 are 213–216. A code cannot be computed as a base plus N; Custom6 is 96, not 51.
    ''' </summary>
    <Rank(120)> Custom6 = 96
    <Rank(120)> Custom7 = 97
    <Rank(120)> Custom8 = 98
    <Rank(120)> Custom9 = 99
    <Rank(120)> Custom10 = 128
    <Rank(120)> Custom11 = 129
    <Rank(120)> Custom12 = 130
    <Rank(120)> Custom13 = 131
    <Rank(120)> Custom14 = 132
    <Rank(120)> Custom15 = 133
    <Rank(120)> Custom16 = 134
    <Rank(50)> DisableCrossfade = 51
    <Description("Disc#"), Rank(40), DataTypeAttribute(DataType.Number)> DiscNo = 52
    <Description("Disc-Track#"), Rank(40)> DiscAndTrackNo = 53
    <Description("Disc Count"), DataTypeAttribute(DataType.Number), Rank(40)> DiscCount = 54
    <Rank(120)> Encoder = 55
    <Description("Episode Date"), DataTypeAttribute(DataType.Date), Rank(60)> EpisodeDate = 56
    <Description("Episode Description"), Rank(200)> EpisodeDescription = 57
    <Rank(120)> EqualiserName = 58
    <Rank(130), DataTypeAttribute(DataType.Enum)> Genre = 59
    <DataTypeAttribute(DataType.Enum), Rank(100), Description("Genre Category")> GenreCategory = 60
    GenreSplits = 83
    <Rank(135), Description("Grouping"), DataTypeAttribute(DataType.Enum)> Grouping = 61
    LastFmScrobble = 91
    <Rank(135), Description("Lyricist")> Lyricist = 62
    <Description("Lyrics?"), Rank(45)> HasLyrics = 63
    <Rank(120), DataTypeAttribute(DataType.Enum)> Mood = 64
    <Description("Title"), Rank(160)> Title = 65
    <Rank(120), DataTypeAttribute(DataType.Enum)> Occasion = 66
    <Ordinal(15), Description("Origin"), Rank(16)> Origin = 67
    <DataTypeAttribute(DataType.Time), Description("Start"), Rank(50)> PlaybackStartTime = 70
    <Description("End"), DataTypeAttribute(DataType.Time), Rank(50)> PlaybackEndTime = 71
    <Description("Playlist"), Rank(145), DataTypeAttribute(DataType.Enum)> Playlists = 72
    <Rank(135)> Publisher = 73
    <Rank(80), DataTypeAttribute(DataType.Enum)> Quality = 74
    <Ordinal(75), SortOrder(75), Rank(75), DataTypeAttribute(DataType.Rating)> Rating = 75
    <Ordinal(16), Rank(36), Description("Love"), DataTypeAttribute(DataType.Enum)> RatingLoveBan = 76
    <Ordinal(75), Description("Album Rating"), SortOrder(75), Rank(75), DataTypeAttribute(DataType.Rating)> RatingAlbum = 104
    ''' <summary>
    ''' This member shares its name with the Rank attribute. Inside attribute brackets the name
    ''' resolves to the attribute type, so other code refers to the member as TagCode.Rank.
    ''' </summary>
    <Ordinal(16), Description("#"), Rank(25), DataTypeAttribute(DataType.Number)> Rank = 78
    <DataTypeAttribute(DataType.Number), Description("Random #")> Random = 79
    <Rank(25), DataTypeAttribute(DataType.Number), Description("Volume Adjustment")> RelativeVolumeAdjustment = 80
    RememberPlaybackPosition = 81
    <Rank(50)> SkipWhenShuffling = 82
    <DataTypeAttribute(DataType.Enum), Description("Keywords"), Rank(120)> Keywords = 84
    <Rank(60), DataTypeAttribute(DataType.Enum)> Tempo = 85
    <DataTypeAttribute(DataType.Number), Description("Track#"), Rank(40)> TrackNo = 86
    <DataTypeAttribute(DataType.Number), Description("Track Count"), Rank(40)> TrackCount = 87
    <DataTypeAttribute(DataType.Date), Rank(40)> Year = 88
    ''' <summary>
    ''' Year is typed as a date, while this is the numeric year. It is numbered 35, within the
    ''' file's lower range, even though it is declared after 88.
    ''' </summary>
    <DataTypeAttribute(DataType.Number), Description("Year (yyyy)"), Rank(40)> YearOnly = 35
    <Description("iTunes Compilation")> CompilationFlag = 92
    OtherTags = 93
    <DataTypeAttribute(DataType.Number), Description("Track Gain"), Rank(55)> ReplayGainTrack = 94
    <DataTypeAttribute(DataType.Number), Description("Album Gain"), Rank(55)> ReplayGainAlbum = 95

    'Virtual Metadata
    <Description(".Ext"), Rank(55)> FileExtension = 100
    <Rank(150), Description("Path")> FilePath = 106
    <Description("iTunes Podcast")> PodcastFlag = 101
    <Description("iTunes Subscription")> PodcastSubscription = 102
    <DataTypeAttribute(DataType.Enum), Rank(60), Description("Decade")> Decade = 105
    <Description("Album [Year]"), Rank(135)> AlbumAndYear = 107
    <Description("Album Unique Id")> AlbumUniqueId = 108
    ''' <summary>
    ''' Virtual fields are split the same way: 1–5 are 109–113, 6–9 are 122–125, 10–16 are 135–141,
    ''' 17–25 are 149–157, 26–32 are 185–191 and 33–50 are 194–211. For example, Virtual6 is 122,
    ''' not 114.
    ''' </summary>
    <Rank(120)> Virtual1 = 109
    <Rank(120)> Virtual2 = 110
    <Rank(120)> Virtual3 = 111
    <Rank(120)> Virtual4 = 112
    <Rank(120)> Virtual5 = 113
    SynchronisedLyrics = 103
    Lyrics = 114
    <Rank(55), DataTypeAttribute(DataType.Number), Description("Artist Track Count")> ArtistTrackCount = 115
    <Rank(100), Description("Artwork Location")> ArtworkLocation = 116
    <Description("Album Track Count"), DataTypeAttribute(DataType.Number), Rank(55)> AlbumTrackCount = 117
    KeepTracksInSequence = 118
    <DataTypeAttribute(DataType.Enum), Rank(70), Description("Video Kind")> VideoKind = 119
    <Rank(100), Description("Season")> VideoSeason = 120
    <Rank(100), Description("Episode")> VideoEpisode = 121
    <Rank(120)> Virtual6 = 122
    <Rank(120)> Virtual7 = 123
    <Rank(120)> Virtual8 = 124
    <Rank(120)> Virtual9 = 125
    <Rank(120)> Virtual10 = 135
    <Rank(120)> Virtual11 = 136
    <Rank(120)> Virtual12 = 137
    <Rank(120)> Virtual13 = 138
    <Rank(120)> Virtual14 = 139
    <Rank(120)> Virtual15 = 140
    <Rank(120)> Virtual16 = 141
    <Rank(55), DataTypeAttribute(DataType.Time), Description("Album Duration")> AlbumDuration = 126
    ''' <summary>
    ''' String is set explicitly here and on AlbumPlayed, although both hold a yes/no style answer.
    ''' </summary>
    <Rank(55), DataTypeAttribute(DataType.String), Description("Album Complete?")> AlbumComplete = 142
    <Rank(120)> Genres = 143
    <Rank(120)> Artists = 144
    <Rank(120), Description("Artists: Artist")> ArtistsWithArtistRole = 145
    <Rank(120), Description("Artists: Performer")> ArtistsWithPerformerRole = 146
    <Rank(120), Description("Artists: Guest")> ArtistsWithGuestRole = 147
    <Rank(120), Description("Artists: Remixer")> ArtistsWithRemixerRole = 148
    <Rank(120)> Virtual17 = 149
    <Rank(120)> Virtual18 = 150
    <Rank(120)> Virtual19 = 151
    <Rank(120)> Virtual20 = 152
    <Rank(120)> Virtual21 = 153
    <Rank(120)> Virtual22 = 154
    <Rank(120)> Virtual23 = 155
    <Rank(120)> Virtual24 = 156
    <Rank(120)> Virtual25 = 157
    <DataTypeAttribute(DataType.String), Rank(55), Description("Album Played?")> AlbumPlayed = 158
    <Ordinal(75), Description("Dimensions"), Rank(80)> PictureDimensions = 159
    <Description("Count"), Rank(40)> PictureCount = 160
    <Description("Picture Location"), Rank(150)> PictureLocation = 161
    <Description("Encoding"), Rank(60)> PictureEncoding = 162
    <Description("Sort Title"), Rank(120)> SortTitle = 163
    <Description("Sort Album"), Rank(120)> SortAlbum = 164
    <Description("Sort Album Artist"), Rank(120)> SortAlbumArtist = 165
    <Description("Sort Artist"), Rank(120)> SortArtist = 166
    <Description("Sort Composer"), Rank(120)> SortComposer = 167
    <Description("Work"), Rank(120)> Work = 168
    <Description("Movement Name"), Rank(120)> MovementName = 169
    <Description("Movement #"), Rank(40), DataTypeAttribute(DataType.Number)> MovementNo = 170
    <Description("Movement Count"), Rank(40), DataTypeAttribute(DataType.Number)> MovementCount = 171
    <Description("Show Movement"), Rank(40)> ShowMovement = 172
    <Description("Language"), Rank(40)> Language = 173
    <Description("Original Artist"), Rank(120)> OriginalArtist = 174
    <Description("Original Year"), Rank(40), DataTypeAttribute(DataType.Date)> OriginalYear = 175
    <Description("Musician Credits"), Rank(120)> MusicianCredits = 176
    <Description("Original Album"), Rank(120)> OriginalAlbum = 177
    <Description("Title (Display)"), Rank(160)> DisplayTitle = 178
    <Description("Folder Name"), Rank(110)> FolderName = 179
    <Ordinal(55), Description("Date Added (Album)"), Rank(75), DataTypeAttribute(DataType.Date)> AlbumDateAdded = 180
    <Ordinal(55), Description("Last Played (Album)"), Rank(75), DataTypeAttribute(DataType.Date)> AlbumLastPlayed = 181
    <Description("Instruments: Performers"), Rank(110)> InstrumentsPerformers = 182
    <Description("Bit Depth"), Rank(50), DataTypeAttribute(DataType.Number)> BitDepth = 183
    SaveOtherTags = 184
    <Rank(120)> Virtual26 = 185
    <Rank(120)> Virtual27 = 186
    <Rank(120)> Virtual28 = 187
    <Rank(120)> Virtual29 = 188
    <Rank(120)> Virtual30 = 189
    <Rank(120)> Virtual31 = 190
    <Rank(120)> Virtual32 = 191
    <Description("% Played"), Rank(60), DataTypeAttribute(DataType.Number)> PercentPlayed = 192
    <Description("Has PDF?"), Rank(40)> HasPdf = 193
    <Rank(120)> Virtual33 = 194
    <Rank(120)> Virtual34 = 195
    <Rank(120)> Virtual35 = 196
    <Rank(120)> Virtual36 = 197
    <Rank(120)> Virtual37 = 198
    <Rank(120)> Virtual38 = 199
    <Rank(120)> Virtual39 = 200
    <Rank(120)> Virtual40 = 201
    <Rank(120)> Virtual41 = 202
    <Rank(120)> Virtual42 = 203
    <Rank(120)> Virtual43 = 204
    <Rank(120)> Virtual44 = 205
    <Rank(120)> Virtual45 = 206
    <Rank(120)> Virtual46 = 207
    <Rank(120)> Virtual47 = 208
    <Rank(120)> Virtual48 = 209
    <Rank(120)> Virtual49 = 210
    <Rank(120)> Virtual50 = 211
    <Rank(120)> Composers = 212
    <Rank(120)> Custom17 = 213
    <Rank(120)> Custom18 = 214
    <Rank(120)> Custom19 = 215
    <Rank(120)> Custom20 = 216

    ''' <summary>
    ''' A separate code from FileSize (7), carrying no display attributes.
    ''' </summary>
    FileSizeInBytes = 217

    <DataTypeAttribute(DataType.Enum), Description("Filter Name")> LibraryFilterName = 218

    ''' <summary>
    ''' Links the music explorer can show for an artist; no file tag.
    ''' </summary>
    RelatedArtists = 219
    WebLink = 220
End Enum

End Namespace
