''' <summary>
''' Copies an existing drag event's data, key state, position and effects, and adds the target grid
''' row plus handled, processed and drop-result fields.
''' </summary>
Friend NotInheritable Class ExtendedDragEventArgs2
    Inherits DragEventArgs

    Public ReadOnly DropTarget As GridRowInfo
    Public IsHandled As Boolean = False
    Public IsProcessed As Boolean = False
    Public DropItem As DropResult

    Public Sub New(e As DragEventArgs, target As GridRowInfo)
        MyBase.New(e.Data, e.KeyState, e.X, e.Y, e.AllowedEffect, e.Effect)
        DropTarget = target
    End Sub

End Class
