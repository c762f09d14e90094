' Event argument types for a custom tree control, each carrying the node concerned. The paint
' arguments let a handler cancel drawing or change what is drawn: bounds, state, expander and
' image flags, text offset, text and font. Separate types add a cancellable tree action, mouse
' button and location, an edit's changed flag, and a cancellable drag-over query.
Namespace Controls

   ''' <summary>
   ''' Only Graphics is fixed; every other field is public and writable so handlers can alter how
   ''' the node is drawn.
   ''' </summary>
   Friend NotInheritable Class TreeNodePaintEventArgs
      Inherits ComponentModel.CancelEventArgs
      Public ReadOnly Graphics As Drawing.Graphics
      Public Bounds As Drawing.Rectangle
      Public Node As Tree.TreeNode
      Public State As ControlElementState
      Public DrawExpander As Boolean
      Public DrawImage As Boolean
      Public TextOffset As Drawing.Point
      Public TextOverride As String
      Public FontOverride As Drawing.Font
      Public Sub New(ByVal g As Drawing.Graphics)
         MyBase.New()
         Me.Graphics = g
      End Sub
   End Class


   Friend Class TreeNodeEventArgs
      Inherits EventArgs
      Public ReadOnly Node As Tree.TreeNode
      Public Sub New(ByVal node As Tree.TreeNode)
         MyBase.New()
         Me.Node = node
      End Sub
   End Class

   Friend NotInheritable Class TreeNodeCancelEventArgs
      Inherits TreeNodeEventArgs
      Public ReadOnly Action As Windows.Forms.TreeViewAction
      ''' <summary>
      ''' Cancel is a field of this class, not inherited from CancelEventArgs, and defaults to
      ''' False.
      ''' </summary>
      Public Cancel As Boolean = False

      Public Sub New(ByVal node As Tree.TreeNode, ByVal action As Windows.Forms.TreeViewAction)
         MyBase.New(node)
         Me.Action = action
      End Sub
   End Class

   Friend NotInheritable Class TreeNodeMouseEventArgs
      Inherits TreeNodeEventArgs
      Public ReadOnly Button As Windows.Forms.MouseButtons
      Public ReadOnly Location As Drawing.Point
      Public Sub New(ByVal node As Tree.TreeNode, ByVal button As Windows.Forms.MouseButtons, ByVal location As Drawing.Point)
         MyBase.New(node)
         Me.Button = button
         Me.Location = location
      End Sub
   End Class

   Friend NotInheritable Class TreeNodeEditEventArgs
      Inherits TreeNodeEventArgs
      Public ReadOnly IsChanged As Boolean
      Public Sub New(ByVal node As Tree.TreeNode, ByVal isChanged As Boolean)
         MyBase.New(node)
         Me.IsChanged = isChanged
      End Sub
   End Class

   Friend NotInheritable Class TreeViewQueryDragOverEventArgs
      Inherits Windows.Forms.DragEventArgs
      Public ReadOnly Node As Tree.TreeNode
      Public Cancel As Boolean = False
      Public Sub New(ByVal e As Windows.Forms.DragEventArgs, ByVal node As Tree.TreeNode)
         ' All drag values are copied into a new object, so setting Effect here does not alter e.
         MyBase.New(e.Data, e.KeyState, e.X, e.Y, e.AllowedEffect, e.Effect)
         Me.Node = node
      End Sub
   End Class

End Namespace
