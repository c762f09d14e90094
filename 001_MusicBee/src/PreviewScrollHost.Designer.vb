Partial Class PreviewScrollHost
    Inherits ActionHost

    Private ReadOnly scrollHost As ScrollHost

    Private ReadOnly layoutOptions As PanelLayoutOptions

End Class
