Partial Friend NotInheritable Class DownloadPopup

    Private ReadOnly _scrollHost As New ScrollHost(PanelKind.Control)

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Application.RemoveMessageFilter(Me)
        RemoveHandler Program.MainWindow.LocationChanged, AddressOf MainWindow_LocationChanged
        DownloadManager.RemoveDownloadAddedHandler(AddressOf Download_Added)
        _refreshTimer.Dispose()
        DetachDownloads()
        MyBase.Dispose(disposing)
    End Sub

End Class
