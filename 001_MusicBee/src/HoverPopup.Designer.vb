Partial Class HoverPopup
    Inherits BalloonForm

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Application.RemoveMessageFilter(Me)
        If hideTimer IsNot Nothing Then hideTimer.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
