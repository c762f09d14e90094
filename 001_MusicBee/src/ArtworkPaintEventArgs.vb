''' <summary>
''' Bundles what a handler needs to paint artwork: the Graphics, the target width and height, the
''' clip rectangle, the ArtworkRenderer and the ColorScheme, all fixed at construction. Only Handled
''' can change; it starts False, and a handler may set it.
''' </summary>
Friend NotInheritable Class ArtworkPaintEventArgs : Inherits EventArgs

    Public ReadOnly Graphics As Graphics
    Public ReadOnly width As Integer
    Public ReadOnly height As Integer
    Public ReadOnly clipRect As Rectangle
    Public ReadOnly state As ArtworkRenderer
    Public ReadOnly artwork As ColorScheme
    Public Handled As Boolean = False

    ' -------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal g As Graphics, ByVal w As Integer, ByVal h As Integer, ByVal r As Rectangle, ByVal s As ArtworkRenderer, ByVal a As ColorScheme)

        Graphics = g
        width = w
        height = h
        clipRect = r
        state = s
        artwork = a
    End Sub
End Class
