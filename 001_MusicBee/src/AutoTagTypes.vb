''' <summary>
''' What an auto-tagging run looks up: the commands of the Tools menu open the track auto-tagger
''' (TrackAutoTaggerPanel) and the album auto-tagger with one of these.
''' </summary>
Friend Enum AutoTagMode
    Track
    Album
    Tags
    UpdateTags
    InferTags
    InferTagsSingle
    FromFilename
    FromFilenameEdit
    Artwork
    MissingPictures
    Lyrics
    MissingLyrics
    TagCloudReplacement
End Enum

''' <summary>
''' The kind of picture the artwork downloader searches for; saved as a number in the downloader's
''' dialog settings.
''' </summary>
Friend Enum ArtworkDownloadCategory
    None
    AlbumCover
    ArtistThumb
    MovieBackdrop
End Enum
