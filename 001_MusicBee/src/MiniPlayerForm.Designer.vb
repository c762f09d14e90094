Partial Class MiniPlayerForm
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        Me.CleanupDocking()
        Application.RemoveMessageFilter(Me)
        Me.releaseTimer.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
