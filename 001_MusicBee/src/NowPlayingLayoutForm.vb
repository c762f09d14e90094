''' <summary>
''' Dialog hosting a SidebarOptionsPanel under a localised title; AddChanged and RemoveChanged
''' manage a private event that RaiseChanged fires with the form as sender.
''' </summary>
Friend NotInheritable Class NowPlayingLayoutForm
    Inherits DialogFormBase

    Private Event DoFire As EventHandler

    Public Sub New()
        MyBase.New(New SidebarOptionsPanel(), Nothing, Program.DefaultLocation, False)
        Me.Text = Localiser.GetText("NPL.frm.12A453AC", "Now Playing Layout Configuration")
    End Sub

    Public Sub AddChanged(ByVal handler As EventHandler)
        AddHandler DoFire, handler
    End Sub

    Public Sub RemoveChanged(ByVal handler As EventHandler)
        RemoveHandler DoFire, handler
    End Sub

    Public Sub RaiseChanged()
        RaiseEvent DoFire(Me, EventArgs.Empty)
    End Sub
End Class
