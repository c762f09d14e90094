''' <summary>
''' Message filter that is installed only while its form is active. Activated adds it and Deactivate
''' removes it, while Disposed removes it if it is still counted, unhooks all three events and drops
''' the form. While installed, mouse wheel messages are redirected to the control under the pointer.
''' Extended mouse button presses run the configured back or forward command, or play the previous
''' or next track. Returning True from the filter swallows a message; False lets normal dispatch
''' continue.
''' </summary>
Friend NotInheritable Class WebBrowserFocusFilter
   Implements IMessageFilter
   Private _form As Form  ' form to attach to
   ''' <summary>
   ''' Activations minus deactivations. A positive count at disposal means the filter is still
   ''' registered.
   ''' </summary>
   Private eventCount As Integer = 0

   Public Sub New(ByVal ownerForm As Form)
      _form = ownerForm
      AddHandler ownerForm.Activated, AddressOf OnActivate
      AddHandler ownerForm.Deactivate, AddressOf OnDeactivate
      AddHandler ownerForm.Disposed, AddressOf OnClose
   End Sub

   Private Sub OnActivate(ByVal sender As Object, ByVal e As EventArgs)
      eventCount += 1
      Application.AddMessageFilter(Me)
   End Sub

   Private Sub OnDeactivate(ByVal sender As Object, ByVal e As EventArgs)
      eventCount -= 1
      Application.RemoveMessageFilter(Me)
   End Sub

   Private Sub OnClose(ByVal sender As Object, ByVal e As EventArgs)
      If eventCount > 0 Then Application.RemoveMessageFilter(Me)
      RemoveHandler _form.Activated, AddressOf OnActivate
      RemoveHandler _form.Deactivate, AddressOf OnDeactivate
      RemoveHandler _form.Disposed, AddressOf OnClose
      _form = Nothing
   End Sub

   Private Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
      If m.Msg = 522 Then 'WM_MOUSEWHEEL
         ' After disposal the form is gone, so wheel messages pass through untouched.
         If _form Is Nothing Then Return False
         Return RouteMouseWheel(_form, m)
      ElseIf m.Msg = 523 Then 'WM_XBUTTONDOWN
         Return HandleXButton(m)
      End If
      Return False
   End Function


   ''' <summary>
   ''' Finds the deepest visible control under the pointer. A message already aimed at that control
   ''' while it has focus is left alone. A message from inside a WebBrowser is swallowed unless the
   ''' form is the main window. Otherwise the message is reposted to the target, unless the target
   ''' is itself a WebBrowser. Any exception lets the message through.
   ''' </summary>
   Public Shared Function RouteMouseWheel(ByVal frm As Form, ByVal m As Message) As Boolean
      Try
         If frm Is Nothing Then Return False

         'send mouse wheel msgs to the control under the cursor
         Dim newTarget As Control = FindControlAtPoint(frm, DataHelper.GetPointFromMessageParam(m.LParam))
         If newTarget IsNot Nothing Then
            If m.HWnd = newTarget.Handle AndAlso newTarget.Focused Then Return False ' already targetted
            If TypeOf Control.FromChildHandle(m.HWnd) Is WebBrowser Then
               Return frm IsNot Program.MainWindow
            ElseIf m.HWnd <> newTarget.Handle AndAlso Not TypeOf newTarget Is WebBrowser Then
               ' The target handle and the original parameters go to PostMessage. Returning True stops
               ' normal dispatch of the original message.
               Win32.PostMessage(newTarget.Handle, 522, m.WParam, m.LParam)
               Return True
            End If
         End If
      Catch
      End Try
      Return False
   End Function

   Public Shared Function HandleXButton(ByVal m As Message) As Boolean
      Try
         ' Bit 16 of WParam selects the button. For example, 0x00010000 is treated as XBUTTON1,
         ' and every other value as XBUTTON2.
         If ((m.WParam.ToInt32() >> 16) And 1) = 1 Then 'XBUTTON1
            Select Case Settings.HotKeySettings.MouseX1Command
               ' With no command configured, the press passes through. Back and forward run only
               ' while the main window is visible. Any other command plays the previous or next
               ' track.
               Case MusicBee.ApplicationCommand.None
                  Return False
               Case MusicBee.ApplicationCommand.GeneralGoBack
                  If Program.MainWindow.Visible Then Program.CommandRouter.ExecuteCommand(MusicBee.ApplicationCommand.GeneralGoBack, Nothing, Nothing)
               Case Else
                  NowPlayingQueue.PlayPrevious()
            End Select
         Else
            Select Case Settings.HotKeySettings.MouseX2Command
               Case MusicBee.ApplicationCommand.None
                  Return False
               Case MusicBee.ApplicationCommand.GeneralGoForward
                  If Program.MainWindow.Visible Then Program.CommandRouter.ExecuteCommand(MusicBee.ApplicationCommand.GeneralGoForward, Nothing, Nothing)
               Case Else
                  NowPlayingQueue.PlayNext()
            End Select
         End If
      Catch
      End Try
      ' Reached after a handled press and also after an exception, so either way the press is
      ' swallowed.
      Return True
   End Function

   ''' <summary>
   ''' Descends through visible children until it reaches a control with no children or no child
   ''' under the point. PointToClient is applied at every level, so the point must be in screen
   ''' coordinates.
   ''' </summary>
   Private Shared Function FindControlAtPoint(ByVal ctrl As Control, ByVal client As Point) As Control
      If ctrl.Controls.Count = 0 Then
         Return ctrl
      Else
         Dim child As Control = ctrl.GetChildAtPoint(ctrl.PointToClient(client), GetChildAtPointSkip.Invisible)
         If child Is Nothing Then
            Return ctrl
         Else
            Return FindControlAtPoint(child, client)
         End If
      End If
   End Function
End Class
