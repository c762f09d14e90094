''' <summary>
''' Sends the mouse wheel of a dialog to the control under the pointer rather than the one with
''' the focus, while the dialog is active.
''' </summary>
Friend NotInheritable Class MouseMessageFilter
  Implements IMessageFilter

  Private Const WM_MOUSEWHEEL As Integer = &H20A
  Private ReadOnly owner As Form

  Public Sub New(ByVal owner As Form)
    Me.owner = owner
    AddHandler owner.HandleCreated, Sub() Application.AddMessageFilter(Me)
    AddHandler owner.HandleDestroyed, Sub() Application.RemoveMessageFilter(Me)
  End Sub

  Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
    If m.Msg <> WM_MOUSEWHEEL OrElse Form.ActiveForm IsNot owner Then Return False
    Dim target As Control = owner
    Dim point As Point = owner.PointToClient(Cursor.Position)
    Do
      Dim child As Control = target.GetChildAtPoint(point, GetChildAtPointSkip.Invisible Or GetChildAtPointSkip.Disabled)
      If child Is Nothing Then Exit Do
      point = child.PointToClient(target.PointToScreen(point))
      target = child
    Loop
    If target Is owner OrElse target.Handle = m.HWnd Then Return False
    Win32.PostMessage(target.Handle, m.Msg, m.WParam, m.LParam)
    Return True
  End Function
End Class
