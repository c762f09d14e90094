''' <summary>
''' Copies the position, keys, data and effects of an existing DragEventArgs, and adds a
''' CheckTree.NodeHandle context and a Handled flag that starts False.
''' </summary>
Friend NotInheritable Class ExtendedDragEventArgs
    Inherits System.Windows.Forms.DragEventArgs

    Public ReadOnly Context As CheckTree.NodeHandle
    Public Handled As Boolean

    Public Sub New(ByVal x As System.Windows.Forms.DragEventArgs, ByVal options As CheckTree.NodeHandle)
        MyBase.New(x.Data, x.KeyState, x.X, x.Y, x.AllowedEffect, x.Effect)
        Handled = False
        Context = options
    End Sub
End Class
