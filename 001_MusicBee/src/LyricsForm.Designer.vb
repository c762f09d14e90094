Partial Friend NotInheritable Class LyricsForm
    Inherits FormBase

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        NowPlayingQueue.afbv(New NowPlayingQueue.TrackSelectedHandler(AddressOf ShowTrackInfo))

        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly _lyricsView As LyricsView
    Private ReadOnly _btnSave As MessageButton
    Private ReadOnly _btnUndo As MessageButton
    Private ReadOnly _btnTextSmaller As MessageButton
    Private ReadOnly _btnTextLarger As MessageButton

End Class
