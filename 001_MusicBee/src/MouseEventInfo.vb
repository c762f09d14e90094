''' <summary>
''' Track-selection event arguments for a tree node that add the mouse button and location of the
''' triggering event.
''' </summary>
Friend NotInheritable Class MouseEventInfo
    Inherits TrackSelectionEventArgs
    Public ReadOnly Button As MouseButtons
    Public ReadOnly Location As Point
    Public Sub New(node As CheckTree.NodeHandle, button As MouseButtons, location As Point)
        MyBase.New(node)
        Me.Button = button
        Me.Location = location
    End Sub
End Class
