Partial Friend NotInheritable Class ArtworkDownloadForm2
    Inherits FormBase

    Private ReadOnly artworkDownloader As ArtworkDownloadForm

End Class
