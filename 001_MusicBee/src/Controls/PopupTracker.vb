' Shows a borderless popup holding one slider that starts at a given value and passes each change
' on through ValueChanged. A single timer closes the popup: each tick closes it unless a mouse
' button is held over it, and mouse and value events restart the timer with an interval chosen per
' case. While shown, it sends mouse-wheel messages to the slider.
Namespace Controls
    Friend NotInheritable Class PopupTracker
        Inherits PopupContainer
        Implements IMessageFilter
        Public Event ValueChanged As EventHandler

        Private tracker As New Tracker
        Private timer As New Timer()

        Public Sub New(ByVal bounds As Rectangle, ByVal trackerColors As ColorElement, ByVal buttonColors As ColorElement, ByVal initialValue As Double)
            MyBase.New(False)

            ' Left inset is 3 DPI-scaled pixels, top and bottom follow the font height, and the
            ' right keeps 30 DPI-scaled pixels. The popup grows by these amounts so the slider's
            ' inner area keeps the requested size.
            Dim padding As New Padding(
                Display.DpiScaledPx(3),
                Display.GetFontScaledHeight(7),
                Display.DpiScaledPx(30),
                Display.GetFontScaledHeight(7))
            Me.Bounds = New Rectangle(bounds.Location, New Size(bounds.Width + padding.Horizontal, bounds.Height + padding.Vertical))
            tracker.Padding = padding
            ' The slider fills the whole popup, so its mouse coordinates equal the popup's client
            ' coordinates, which the bounds checks below rely on.
            tracker.Bounds = New Rectangle(0, 0, Width, Height)
            tracker.Mode = TrackerMode.BarSlideFatNoFill
            tracker.ButtonColors.Default = buttonColors
            tracker.Colors.Default = trackerColors
            tracker.Initialise()
            tracker.Value = initialValue
            Me.Controls.Add(tracker)

            AddHandler tracker.MouseDown, AddressOf tracker_MouseDown
            AddHandler tracker.MouseMove, AddressOf tracker_MouseMove
            AddHandler tracker.ValueChanged, AddressOf tracker_ValueChanged

            AddHandler timer.Tick, AddressOf timer_Tick
            ' The timer does not run until the first mouse or value event.
            timer.Interval = 2000
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If timer IsNot Nothing Then timer.Dispose()
            Application.RemoveMessageFilter(Me)
            MyBase.Dispose(disposing)
        End Sub

        Protected Overrides Sub OnShown(ByVal e As EventArgs)
            Application.AddMessageFilter(Me)
        End Sub

        Public ReadOnly Property Value() As Double
            Get
                Return tracker.Value
            End Get
        End Property

        Private Sub tracker_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
            RaiseEvent ValueChanged(Me, e)
            ' Each change pushes the next close check one full interval later. After wheel turns
            ' with no button held, that check closes the popup.
            timer.Stop()
            timer.Start()
        End Sub

        Private Sub tracker_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
            ' Capture keeps mouse-down events coming to the slider even when the click lands
            ' outside the popup, which lets the outside-click check below close it.
            If Not tracker.Capture Then tracker.Capture = True
            timer.Stop()
            ' Only a mouse-down sets an interval below 800 ms. With the left button held a move
            ' jumps straight to 800 ms; otherwise each move adds 200, e.g. 200, 400, 600, 800.
            If timer.Interval < 800 Then
                If e.Button = Windows.Forms.MouseButtons.Left Then
                    timer.Interval = 800
                Else
                    timer.Interval += 200
                End If
            End If
            timer.Start()
        End Sub

        Private Sub tracker_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
            If Not New Rectangle(0, 0, Width, Height).Contains(e.Location) Then
                Close()
            Else
                timer.Stop()
                timer.Interval = 200
                timer.Start()
            End If
        End Sub

        Private Sub timer_Tick(ByVal sender As Object, ByVal e As EventArgs)
            If Control.MouseButtons = Windows.Forms.MouseButtons.None OrElse
                Not New Rectangle(0, 0, Width, Height).Contains(PointToClient(Control.MousePosition)) Then Close()
        End Sub

        Private Function PreFilterMessage(ByRef m As Message) As Boolean Implements System.Windows.Forms.IMessageFilter.PreFilterMessage
            If m.Msg = Win32.WM_MOUSEWHEEL Then
                ' Wheel messages for any window of the application go to the slider with wParam
                ' and lParam cut to their low 32 bits. Returning True drops the original message.
                Win32.SendMessage(tracker.Handle, m.Msg, BitConverter.ToInt32(BitConverter.GetBytes(m.WParam.ToInt64()), 0), BitConverter.ToInt32(BitConverter.GetBytes(m.LParam.ToInt64()), 0))
                Return True
            End If
            Return False
        End Function
    End Class
End Namespace
