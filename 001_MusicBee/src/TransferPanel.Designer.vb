Partial Class TransferPanel
    Inherits ThemedUserControl

    Private ReadOnly _errorLabel As TextLabel
    Private ReadOnly _noticeLabel As TextLabel
    Private ReadOnly _confirmButton As MessageButton
    Private ReadOnly _targetLabel As TextLabel
    Private ReadOnly _itemColumn As GridControlBase.ListColumn
    Private ReadOnly _statusColumn As GridControlBase.ListColumn
    Private ReadOnly _itemGrid As GridControlBase
    Private ReadOnly _titleLabel As TextLabel
    Private ReadOnly _closeButton As MessageButton
    Private ReadOnly _promptLabel As TextLabel

    Protected Overrides Sub Dispose(disposing As Boolean)
        RemoveHandler JobStarted, AddressOf Panel_JobStarted
        RemoveHandler DeviceConnected, AddressOf Panel_DeviceConnected
        RemoveHandler DeviceDisconnected, AddressOf Panel_DeviceDisconnected
        RemoveHandler JobStarting, AddressOf Panel_JobStarting
        RemoveHandler DeviceReady, AddressOf Panel_DeviceReady
        RemoveHandler JobStatus, AddressOf Panel_JobStatus
        RemoveHandler ItemFailed, AddressOf Panel_ItemFailed
        RemoveHandler ItemSucceeded, AddressOf Panel_ItemSucceeded
        RemoveHandler DeviceFinished, AddressOf Panel_DeviceFinished
        RemoveHandler DeviceStopped, AddressOf Panel_DeviceStopped
        RemoveHandler JobEnded, AddressOf Panel_JobEnded
        RemoveHandler DeviceFailed, AddressOf Panel_DeviceFailed
        If _hostForm IsNot Nothing Then
            ReleaseSession()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
