' Plain input record for TreeNode.SetNodes: each instance supplies one node's text, image, tag,
' comparable value and pending-children flag, plus an optional nested list of child records built
' recursively.
Imports System.Collections.Generic

Namespace Controls
    Class TreeNodeData
        Public Text As String
        Public Image As Bitmap
        Public Tag As Object
        Public HasNodesPending As Boolean
        Public ComparableValue As String
        Public Nodes As List(Of TreeNodeData)

        Sub New()
        End Sub

        Sub New(text As String)
            Me.Text = text
        End Sub

        Sub New(text As String, tag As Object, image As Bitmap)
            Me.Text = text
            Me.Image = image
            Me.Tag = tag
        End Sub
    End Class
End Namespace
