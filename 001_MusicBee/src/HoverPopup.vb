' Shows a layered popup hosting a value slider and closes it once the user lets go or clicks away.
' When shown, it registers itself as an application message filter and starts a timer. Each tick
' closes the form if the owner window was activated or no mouse button is held, and mouse movement
' keeps pushing that tick back. Wheel messages anywhere in the application are redirected to the
' slider. Slider changes are passed on to handlers added through AddDismissed.
Partial Friend NotInheritable Class HoverPopup
    Implements IMessageFilter

#Region "Private Members"
    Private dismissedHandlers As EventHandler
    Private ClickedOnParent As Boolean
    Private ReadOnly valueSlider As HostBinding
    Private ReadOnly hideTimer As System.Windows.Forms.Timer
    Private ReadOnly popupSize As Size
#End Region

    ''' <summary>
    ''' Lock-free subscribe: combine with the value read, then publish only if the field still holds
    ''' that value; otherwise retry with the newer list, so concurrent adds and removes lose no
    ''' handler.
    ''' </summary>
    Public Sub AddDismissed(ByVal handler As EventHandler)
        Dim current As EventHandler = dismissedHandlers
        Dim previous As EventHandler
        Do
            previous = current
            Dim combined As EventHandler = DirectCast([Delegate].Combine(previous, handler), EventHandler)
            current = System.Threading.Interlocked.CompareExchange(dismissedHandlers, combined, previous)
        Loop While current IsNot previous
    End Sub

    ''' <summary>
    ''' Same retry pattern; removing a handler that was never added leaves the list as it was, and
    ''' removing the last one leaves Nothing.
    ''' </summary>
    Public Sub RemoveDismissed(ByVal handler As EventHandler)
        Dim current As EventHandler = dismissedHandlers
        Dim previous As EventHandler
        Do
            previous = current
            Dim remaining As EventHandler = DirectCast([Delegate].Remove(previous, handler), EventHandler)
            current = System.Threading.Interlocked.CompareExchange(dismissedHandlers, remaining, previous)
        Loop While current IsNot previous
    End Sub

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim params As CreateParams = MyBase.CreateParams
            params.ExStyle = params.ExStyle Or &H80000 ' WS_EX_LAYERED
            Return params
        End Get
    End Property

    ''' <summary>
    ''' The filter is registered only once visible, so wheel redirection and the close polling start
    ''' together.
    ''' </summary>
    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        Application.AddMessageFilter(Me)
        hideTimer.Start()
    End Sub

    Private Sub hideTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' While a button is held, for example during a drag, the popup stays open unless
        ' deactivation has set the flag.
        If ClickedOnParent OrElse (Control.MouseButtons = MouseButtons.None) Then
            Me.Close()
        End If
    End Sub

    Private Sub dselHideTimer_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        hideTimer.Stop()
        ' Each move restarts the 400 ms countdown, so a tick comes only after the mouse rests.
        hideTimer.Interval = 400
        hideTimer.Start()
    End Sub

    Private Sub valueSlider_Changed(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Reading the field into a local keeps a concurrent RemoveDismissed from emptying it
        ' between the check and the call.
        Dim handler As EventHandler = dismissedHandlers
        If handler IsNot Nothing Then
            handler.Invoke(Me, e)
        End If
    End Sub

    Public Function GetBoundValue() As Double
        Return valueSlider.Value
    End Function

    Protected Overrides Sub OnDeactivate(ByVal e As System.EventArgs)
        ' Deactivation sets the flag and shortens the interval, so the tick about 100 ms later
        ' closes the popup whatever the buttons are doing.
        ClickedOnParent = True
        hideTimer.Interval = 100
        hideTimer.Start()
    End Sub

    Private Function PreFilterMessage(ByRef m As System.Windows.Forms.Message) As Boolean Implements System.Windows.Forms.IMessageFilter.PreFilterMessage
        ' &H20A is WM_MOUSEWHEEL; both parameters are widened to 64 bits and their first four
        ' bytes reread as Int32, giving the low 32 bits on little-endian platforms without the
        ' overflow IntPtr.ToInt32 can raise in 64-bit processes.
        If (m.Msg = &H20A) Then
            ' Forward mouse wheel messages to the slider
            Win32.SendMessage(valueSlider.Handle, m.Msg, BitConverter.ToInt32(BitConverter.GetBytes(m.WParam.ToInt64()), 0), BitConverter.ToInt32(BitConverter.GetBytes(m.LParam.ToInt64()), 0))
            ' True swallows the wheel message so no other control scrolls as well; every other
            ' message passes through.
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' SeekBar whose track redraws are routed into the owning popup's layered rendering.
    ''' </summary>
    Private NotInheritable Class HostBinding
        Inherits SeekBar

        Private ReadOnly popup As HoverPopup

        Public Sub New(ByVal owner As HoverPopup)
            popup = owner
            _valueDirty = True
            _wheelSteps = 0
        End Sub

        Protected Overrides Sub InvalidateTrack()
            ' Rather than invalidating a region, redraws the whole popup through RenderLayered
            ' with the current thumb state.
            popup.RenderLayered(_thumbState)
        End Sub
    End Class
End Class
