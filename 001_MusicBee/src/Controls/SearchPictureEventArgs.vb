' Argument objects for the picture search. The begin arguments carry the search terms, target
' files and handlers into a search, and the begin handler may edit or cancel them. The complete
' arguments return the found artwork, or Nothing, together with the same terms and caller
' parameters.
Imports System.ComponentModel, System.Threading
Imports MusicBee, MusicBee.Api, MusicBee.Core, MusicBee.Net
Imports MusicBee.Media

Namespace Controls
Friend Class PictureSearchBeginEventArgs
    Inherits CancelEventArgs

    Public SourceFiles As List(Of MediaFile), ArtistName As String, AlbumName As String, TrackTitle As String
    ''' <summary>
    ''' The progress handler and its parameters default to Nothing and are passed to the artwork
    ''' query to report progress.
    ''' </summary>
    Public SearchBeginHandler As SearchBeginEventHandler, ProgressChangeHandler As ProgressChangeDelegate = Nothing, ProgressChangeCallerParameters As Object = Nothing, SearchCompleteHandler As SearchCompleteEventHandler
    Public CallerParameters As Object
    Public Sub New(sourceFiles As List(Of MediaFile), artistName As String, albumName As String, trackTitle As String, searchBeginHandler As SearchBeginEventHandler, searchCompleteHandler As SearchCompleteEventHandler, callerParameters As Object)
        Me.SourceFiles = sourceFiles
        Me.ArtistName = artistName : Me.AlbumName = albumName : Me.TrackTitle = trackTitle
        Me.SearchBeginHandler = searchBeginHandler : Me.SearchCompleteHandler = searchCompleteHandler
        Me.CallerParameters = callerParameters
    End Sub
End Class
Friend Class PictureSearchCompleteEventArgs
    Inherits EventArgs

    Public SourceFiles As List(Of MediaFile), ArtistName As String, AlbumName As String, Title As String, Artwork As ArtworkInformation, CallerParameters As Object
    Public Sub New(sourceFiles As List(Of MediaFile), artistName As String, albumName As String, title As String, artwork As ArtworkInformation, callerParameters As Object)
        ' Artwork is Nothing when the search found nothing or the lookup failed.
        Me.Artwork = artwork
        Me.SourceFiles = sourceFiles
        Me.ArtistName = artistName : Me.AlbumName = albumName : Me.Title = title
        Me.CallerParameters = callerParameters
    End Sub
End Class
End Namespace
