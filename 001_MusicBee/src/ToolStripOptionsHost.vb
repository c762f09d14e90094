''' <summary>
''' Wraps an ActionControl so it can sit on a ToolStrip, passing Text through to it and sizing the
''' item from the control's Dimensions. When the hosted control raises its action, the host
''' re-raises it to the handlers kept in committedHandler, with the host itself as sender.
''' </summary>
Friend NotInheritable Class ToolStripOptionsHost
    Inherits ToolStripControlHost

    Private committedHandler As EventHandler
    Private ReadOnly hostedControl As ActionControl = New ActionControl

    Public Sub New()
        MyBase.New(New ActionControl)

        hostedControl = DirectCast(Me.Control, ActionControl)
        hostedControl.MarkSuppressed()
        hostedControl.Dimensions = New Size(DisplayScale.ScaleHorizontal(177), TextBoxControl.ajxq)

        hostedControl.AttachActionHandler(AddressOf HostedControl_Action)
    End Sub

    ''' <summary>
    ''' Compare-and-swap loop: if another thread replaced committedHandler between the read and the
    ''' swap, the combine is retried on the newer delegate, so no subscription is lost.
    ''' </summary>
    Public Sub AddCommitted(ByVal value As EventHandler)
        Dim current As EventHandler = committedHandler
        Dim previous As EventHandler
        Do
            previous = current
            Dim combined As EventHandler = DirectCast([Delegate].Combine(previous, value), EventHandler)
            current = Threading.Interlocked.CompareExchange(committedHandler, combined, previous)
        Loop While current IsNot previous
    End Sub

    ''' <summary>
    ''' Same retry loop as AddCommitted, removing instead of combining; removing a handler that was
    ''' never added leaves the list unchanged.
    ''' </summary>
    Public Sub RemoveCommitted(ByVal value As EventHandler)
        Dim current As EventHandler = committedHandler
        Dim previous As EventHandler
        Do
            previous = current
            Dim remaining As EventHandler = DirectCast([Delegate].Remove(previous, value), EventHandler)
            current = Threading.Interlocked.CompareExchange(committedHandler, remaining, previous)
        Loop While current IsNot previous
    End Sub

    Public Overrides Property Text() As String
        Get
            Return hostedControl.Text
        End Get
        Set(ByVal value As String)
            hostedControl.Text = value
        End Set
    End Property

    ''' <summary>
    ''' The constraining size is ignored; the item always asks for the hosted control's fixed
    ''' Dimensions.
    ''' </summary>
    Public Overrides Function GetPreferredSize(ByVal constrainingSize As Size) As Size
        Return hostedControl.Dimensions
    End Function

    Private Sub HostedControl_Action(ByVal sender As Object, ByVal e As EventArgs)
        ' A local copy is taken so a concurrent RemoveCommitted cannot set the field to Nothing
        ' between the check and the call.
        Dim handler As EventHandler = committedHandler
        If handler IsNot Nothing Then
            handler.Invoke(Me, e)
        End If
    End Sub

End Class
