''' <summary>
''' A menu item that passes its menu path to a plugin's click handler inside a PluginEventArgs. A
''' leading bracketed prefix is removed from the shown text, so "[x]Open" is displayed as "Open";
''' text with no closing bracket is left unchanged. A click reaches the handler only while the item
''' has no sub-items, whereas Execute calls the handler regardless.
''' </summary>
Friend Class PluginToolStripMenuItem
    Inherits Controls.CustomToolStripMenuItem

    Public Plugin As Plugin
    Public MenuPath As String
    Private clickHandler As EventHandler

    Public Sub New(ByVal menuPath As String, ByVal text As String, ByVal clickHandler As EventHandler, ByVal tag As Object, ByVal plugin As Plugin)
        MyBase.New(text)
        If text.StartsWith("[") Then
            Dim pos = text.IndexOf("]"c)
            If pos <> -1 Then Me.Text = text.Substring(pos + 1)
        End If
        Me.MenuPath = menuPath
        Me.Tag = tag
        Me.Plugin = plugin
        Me.clickHandler = clickHandler
        If clickHandler IsNot Nothing Then
            AddHandler Me.Click, AddressOf OnClick
        End If
    End Sub

    Private Sub OnClick(sender As Object, e As EventArgs)
        If Me.DropDownItems.Count = 0 AndAlso clickHandler IsNot Nothing Then
            clickHandler.Invoke(Me, New PluginEventArgs(MenuPath))
        End If
    End Sub

    Public Sub Execute()
        If clickHandler IsNot Nothing Then
            clickHandler.Invoke(Me, New PluginEventArgs(MenuPath))
        End If
    End Sub

End Class
