''' <summary>
''' Event data carrying one CheckTree.NodeHandle selection, fixed at construction.
''' </summary>
Friend Class TrackSelectionEventArgs
    Inherits EventArgs

    Public Sub New(ByVal newSelection As CheckTree.NodeHandle)
        Me.Selection = newSelection
    End Sub

    Public ReadOnly Selection As CheckTree.NodeHandle
End Class
