''' <summary>
''' Menu item that calls a shared click handler, passing its command key in TextEventArgs, and
''' strips everything through the first "]" from a caption that starts with "[". A user click fires
''' the handler only for items without sub-items, while RaiseClick invokes it regardless.
''' </summary>
Friend NotInheritable Class MenuEntry
    Inherits ScreenAwareMenuItem

    Public Action As PluginHost2
    Public CommandKey As String
    Private ReadOnly _clickHandler As EventHandler

    Public Sub New(key As String, caption As String, handler As EventHandler, itemTag As Object, host As PluginHost2)
        MyBase.New(caption)
        If caption.StartsWith("[") Then
            Dim index As Integer = caption.IndexOf("]"c)
            If index <> -1 Then
                Me.Text = caption.Substring(index + 1)
            End If
        End If
        Me.CommandKey = key
        Me.Tag = itemTag
        Me.Action = host
        Me._clickHandler = handler
        If handler IsNot Nothing Then
            AddHandler Me.Click, AddressOf Me.OnItemClick
        End If
    End Sub

    Private Sub OnItemClick(sender As Object, e As EventArgs)
        If Me.DropDownItems.Count = 0 AndAlso Me._clickHandler IsNot Nothing Then
            Me._clickHandler.Invoke(Me, New TextEventArgs(Me.CommandKey))
        End If
    End Sub

    Public Sub RaiseClick()
        If Me._clickHandler IsNot Nothing Then
            Me._clickHandler.Invoke(Me, New TextEventArgs(Me.CommandKey))
        End If
    End Sub
End Class
