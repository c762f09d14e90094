''' <summary>
''' Dialog window that hosts an OrganiserForm2 presenter, draws its own border and saves its window
''' geometry to DialogStateStore. A location whose X is Integer.MinValue marks the window as
''' standalone. A standalone window opens at the program's default location and saves its full
''' bounds under "Org.Bounds" on both moves and resizes. Otherwise only the size is saved, under
''' "Org.Size", on resize.
''' </summary>
Friend NotInheritable Class OrganiserForm
    Inherits DialogFormBase
    Private _loaded As Boolean = False
    Private ReadOnly _organiser As OrganiserForm2
    Private ReadOnly _style As MenuStyle
    Private ReadOnly _isStandalone As Boolean
    Public Sub New(location As Point, style As MenuStyle)
        ' The presenter is created here and read back from _presenter on the next line. The last
        ' argument is true only for the Replay and Scrobble styles.
        MyBase.New(New OrganiserForm2(style), Nothing, If(location.X = Integer.MinValue, Program.DefaultLocation, location), style = MenuStyle.Replay OrElse style = MenuStyle.Scrobble)
        Me._organiser = CType(Me._presenter, OrganiserForm2)
        Me._style = style
        Me.Text = Localiser.GetText("Org.frm.369CCCDB", "File Organiser")
        Me._isStandalone = location.X = Integer.MinValue
        Me.ApplyLayout()
    End Sub

    Public Function HasUnsavedFiles() As Boolean
        Return Me._organiser.HasUnsavedFiles
    End Function

    Public Function GetTargetFolder() As FilePath2
        Return Me._organiser.TargetFolder
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        BarImageRenderer.Shell.Painters.RenderHelper.DrawBorder(e.Graphics, Me.GetBorderBounds())
    End Sub

    Protected Overrides Sub OnLocationChanged(e As EventArgs)
        ' Bounds are not saved while the form is minimized, so reopening never restores a
        ' minimized position.
        If Me._isStandalone AndAlso Me.IsHandleCreated AndAlso Me.WindowState <> FormWindowState.Minimized Then
            DialogStateStore.SetState("Org.Bounds", Me.GetWindowBounds())
        End If
    End Sub

    Protected Overrides Sub OnBoundsUpdated(oldBounds As Rectangle, newBounds As Rectangle)
        ' Until _loaded is true, bound changes neither resize the presenter nor save state.
        If Me._loaded Then
            Me._organiser.Bounds = Me.GetContentBounds()
            If Not Me._isStandalone Then
                DialogStateStore.SetState("Org.Size", Me.GetWindowSize())
            Else
                DialogStateStore.SetState("Org.Bounds", Me.GetWindowBounds())
            End If

            Me.Invalidate()
        End If
    End Sub
End Class
