' Selection event arguments that pass a tree node handle to the base and record whether it is
' checked.
#Region "ToggleableItem"
Friend NotInheritable Class ToggleableItem
    Inherits TrackSelectionEventArgs

    Public ReadOnly IsChecked As Boolean

    Public Sub New(ByVal node As CheckTree.NodeHandle, ByVal checkedState As Boolean)
        MyBase.New(node)
        IsChecked = checkedState
    End Sub
End Class
#End Region
