' Snapshot of a tree's top row, expanded paths, selection and sort order.
Namespace Controls

   Class TreeState
      Public TopIndex As Integer
      Public ExpandedNodePaths As List(Of String())
      Public SortingOrder As Windows.Forms.SortOrder
      Public SelectedNodePath As String()
   End Class

End Namespace
