''' <summary>
''' Window that hosts a PodcastBrowserForm. The constructor sizes, adds and positions the browser
''' and subscribes to its callbacks. Each selection change is re-raised as ItemChosen, with this
''' form as sender. Any dialog result from the browser closes the window, and once shown the browser
''' sets its default buttons on this form.
''' </summary>
Friend NotInheritable Class PodcastDirectoryForm
    Inherits FormBase

    Public Event ItemChosen As ItemChosenHandler

    Private ReadOnly _browser As New PodcastBrowserForm

    Public Sub New()
        MyBase.New()
        Me.Text = Localiser.GetText("Main.menu.PoDi", "Podcast Directory")
        Me._browser.Location = Me.ammi(Me._browser.Size)
        MyBase.Controls.Add(Me._browser)
        FormBase.amod(Me, Program.DefaultLocation)
        Me._browser.AddResultHandler(New ThemedUserControl.DialogResultHandler(AddressOf Me.OnBrowserResult))
        Me._browser.AddSelectionChangedHandler(New PodcastBrowserForm.SelectionChangedHandler(AddressOf Me.OnSelectionChanged))
    End Sub

    Private Sub OnSelectionChanged(ByVal sender As Object, ByVal feed As PodcastFeed)
        RaiseEvent ItemChosen(Me, feed)
    End Sub

    Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
        Me._browser.SetDefaultButtons(Me)
    End Sub

    Private Sub OnBrowserResult(ByVal formResult As System.Windows.Forms.DialogResult)
        Me.Close()
    End Sub

    Public Delegate Sub ItemChosenHandler(ByVal sender As Object, ByVal feed As PodcastFeed)
End Class
