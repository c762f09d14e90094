Partial NotInheritable Class TransferFileManager
    Inherits MusicBee.Controls.DesignerPanel

    Private ReadOnly message As New MusicBee.Controls.Label
    Private ReadOnly scanningDeviceMessage As New MusicBee.Controls.Label
    Private ReadOnly actionButton As New MusicBee.Controls.Button
    Private ReadOnly destination As New MusicBee.Controls.Label
    Private ReadOnly fileColumn As New MusicBee.Controls.ListView.ColumnHeader
    Private ReadOnly statusColumn As New MusicBee.Controls.ListView.ColumnHeader
    Private ReadOnly fileList As New MusicBee.Controls.ListView
    Private ReadOnly action As New MusicBee.Controls.Label
    Private ReadOnly closeButton As New MusicBee.Controls.Button
    Private ReadOnly deleteMessage As New MusicBee.Controls.Label

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        RemoveHandler TransferFileManager.SynchronisationStarting, AddressOf TransferFileDialog_SynchronisationStarting
        RemoveHandler TransferFileManager.SynchronisationScanComplete, AddressOf TransferFileDialog_SynchronisationScanComplete
        RemoveHandler TransferFileManager.FileTransferStarted, AddressOf TransferFileDialog_FileTransferStarted
        RemoveHandler TransferFileManager.FileTransferFailed, AddressOf TransferFileDialog_FileTransferFailed
        RemoveHandler TransferFileManager.FileTransferCompleted, AddressOf TransferFileDialog_FileTransferCompleted
        RemoveHandler TransferFileManager.QueryFileDelete, AddressOf TransferFileDialog_QueryFileDeletion
        RemoveHandler TransferFileManager.DeviceClosed, AddressOf TransferFileDialog_DeviceClosed
        RemoveHandler TransferFileManager.SynchronisationCompleted, AddressOf TransferFileDialog_Completed
        RemoveHandler TransferFileManager.SynchronisationFailed, AddressOf TransferFileDialog_SynchronisationFailed

        If containerForm IsNot Nothing Then
            Abort()
        End If

        MyBase.Dispose(disposing)
    End Sub

End Class
