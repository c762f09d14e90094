''' <summary>
''' A toolbar button whose painting draws one of three icons at (4, 3), chosen by whether it is
''' disabled, unselected or selected.
''' </summary>
Friend NotInheritable Class StatefulToolStripButton
    Inherits ToolStripButton

    Public Sub New()
        Me.Image = IconResources.amun
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim icon As Bitmap
        If Not Me.Enabled Then
            icon = IconResources.SpareBitmapUq
        ElseIf Not Me.Selected Then
            icon = IconResources.MoveUpIcon
        Else
            icon = IconResources.amup
        End If
        e.Graphics.DrawImage(icon, New Point(4, 3))
    End Sub
End Class
