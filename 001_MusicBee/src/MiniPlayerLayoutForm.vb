''' <summary>
''' Dialog hosting a LastFmSettingsPage under a localised layout-editor title, opened below and
''' right of the mini player. OnLayoutChanged lets callers raise LayoutChanged to subscribers.
''' </summary>
Friend NotInheritable Class MiniPlayerLayoutForm
    Inherits DialogFormBase

    Public Event LayoutChanged As EventHandler

    Public Sub New()
        MyBase.New(New LastFmSettingsPage(False), Nothing, New Point(Program.MiniPlayerForm.Left + DisplayScale.ScaleTable(50), Program.MiniPlayerForm.Bottom + DisplayScale.ScaleTable(10)), False)
        Me.Text = Localiser.GetText("MPL.frm.60FE290E", "Mini Player Layout Editor")
    End Sub

    Public Sub OnLayoutChanged()
        RaiseEvent LayoutChanged(Me, EventArgs.Empty)
    End Sub
End Class
