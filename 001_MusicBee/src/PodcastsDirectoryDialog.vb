''' <summary>
''' Shows the podcast directory panel in a form sized to fit it, and finishes the panel's setup only
''' once the form is shown. Closes when the panel asks to, and re-raises the panel's subscription
''' changes with the dialog as sender, so callers listen to the dialog rather than the panel.
''' </summary>
Friend NotInheritable Class PodcastsDirectoryDialog
    Inherits Controls.Form


    Public Event SubscriptionsChanged(sender As Object, subscription As Media.Subscription)

    Private ReadOnly mainPanel As New PodcastsDirectoryPanel


    Public Sub New()
        Me.Text = Localisation.GetTranslation("Main.menu.PoDi", "Podcast Directory")

        ' SetClientSize fits the client area to the panel, and its return value becomes the
        ' panel's position.
        Me.mainPanel.Location = Me.SetClientSize(Me.mainPanel.Size)
        Me.Controls.Add(Me.mainPanel)

        SetBoundedLocation(Me, MusicBeeApplication.DefaultWindowLocation, True)


        AddHandler Me.mainPanel.PanelClosing, AddressOf Me.mainPanel_PanelClosing
        AddHandler Me.mainPanel.SubscriptionsChanged, AddressOf Me.mainPanel_SubscriptionsChanged
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        mainPanel.CompleteInitialisation(Me)
    End Sub

    Private Sub mainPanel_PanelClosing(result As DialogResult, state As Object)
        Me.Close()
    End Sub

    Private Sub mainPanel_SubscriptionsChanged(sender As Object, subscription As Media.Subscription)
        RaiseEvent SubscriptionsChanged(Me, subscription)
    End Sub
End Class
