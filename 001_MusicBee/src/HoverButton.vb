''' <summary>
''' A tooltip control acting as a button that redraws on every focus or hover change. It enters the
''' hover state only while the mouse is over it and both EnabledFlag and _inheritsEnabled are true,
''' and it returns to normal on leave. A click takes focus before the base click runs. Return or
''' Space arriving as a dialog key raises a click and is reported as handled, so the base never sees
''' it. The Opaque style means no background is painted beneath it.
''' </summary>
Friend NotInheritable Class HoverButton
    Inherits TooltipControl

#Region "Member Variables"
    Private _state As ButtonState = ButtonState.Normal
#End Region

#Region "Methods"
    Public Sub New()
        MyBase.New()
        Me.SetStyle(ControlStyles.Opaque, True)
        Me._themeSet = BarImageRenderer.SkinColors.xtr.xut
        Me.Padding = New Padding(0)
    End Sub
#End Region

#Region "Event Handlers"
    Protected Overrides Sub OnEnter(e As EventArgs)
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnLeave(e As EventArgs)
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        If Me.EnabledFlag AndAlso Me._inheritsEnabled Then
            Me._state = ButtonState.Hover
            Me.Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        Me._state = ButtonState.Normal
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnClick(e As EventArgs)
        Me.FocusControl()
        MyBase.OnClick(e)
    End Sub
    Protected Overrides Function ProcessDialogKey(keyData As Keys) As Boolean
        If (keyData = Keys.Return OrElse keyData = Keys.Space) Then
            Me.OnClick(EventArgs.Empty)
            Return True
        End If
        Return MyBase.ProcessDialogKey(keyData)
    End Function

#End Region

End Class
