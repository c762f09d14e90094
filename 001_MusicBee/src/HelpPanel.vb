''' <summary>
''' Event handlers for a help panel. One opens the forum page through WebClient.OpenLink, and the
''' other closes the panel.
''' </summary>
Friend NotInheritable Class HelpPanel

    Private Sub OpenForum(ByVal sender As Object, ByVal e As EventArgs)
        MusicBee.Net.WebClient.OpenLink("http://forum.example/index.php?board=6.0", False)
    End Sub

    Private Sub CloseHelp(ByVal sender As Object, ByVal e As EventArgs)
        Close()
    End Sub

End Class
