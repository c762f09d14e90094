''' <summary>
''' Hosts a TagInspectorPanel in a dialog that can only be widened, restoring its saved bounds from
''' the "tIns.Bounds" setting when it is built and saving them again on every move and resize. Load
''' calls are handed straight to the panel. The panel's PanelClosing event copies the panel's result
''' into DialogResult and closes the form. A close started by the user first goes to the panel's
''' OnFormClosing, which may cancel it, and the owner is reactivated only if the close goes ahead.
''' DialogResult starts as Cancel, so any close that does not pass through the panel reports Cancel.
''' </summary>
Friend NotInheritable Class TagInspectorDialog
    Inherits Controls.Form

    Private ReadOnly mainPanel As New TagInspectorPanel(Me)
    Private ReadOnly mouseHandler As New MouseMessageFilter(Me)

    Public Sub New()
        MyBase.New(True)

        DisableControlsBox()
        mainPanel.Location = SetClientSize(mainPanel.Size)
        Me.MinimumSize = Me.Size
        Me.MaximumSize = New Size(Integer.MaxValue, Me.Height)
        Me.Controls.Add(mainPanel)
        Dim savedBounds As Rectangle = Settings.DialogStateSettings.GetValue(Of Rectangle)("tIns.Bounds")

        If Not savedBounds.IsEmpty Then
            Me.Bounds = savedBounds
        Else
            Me.Location = New Point(Control.MousePosition.X - 200, Control.MousePosition.Y - 50)
        End If

        SetBoundedLocation(Me, Me.Location, True)
        AddHandler mainPanel.PanelClosing, AddressOf mainPanel_PanelClosing
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If e.CloseReason = CloseReason.UserClosing Then
            mainPanel.OnFormClosing(e)

            If Not e.Cancel AndAlso Me.Owner IsNot Nothing Then
                Me.Owner.Activate()
            End If
        End If
    End Sub

    Public Sub Load(ByVal file As Media.MediaFile)
        mainPanel.Load(file)
    End Sub

    Public Function Load(ByVal files As IList(Of Media.MediaFile)) As Boolean
        Return mainPanel.Load(files)
    End Function

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        mainPanel.Bounds = Me.DefaultPanelBounds
    End Sub

    Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
        If Me.IsHandleCreated AndAlso Me.WindowState <> FormWindowState.Minimized Then
            Settings.DialogStateSettings.SetValue("tIns.Bounds", Me.Bounds)
        End If
    End Sub

    Protected Overrides Sub OnLayoutSizeChanged(ByVal invalidatedHorizontalArea As Rectangle, ByVal invalidatedVerticalArea As Rectangle)
        mainPanel.Bounds = Me.DefaultPanelBounds

        If Me.IsHandleCreated Then
            Me.Invalidate()
            Settings.DialogStateSettings.SetValue("tIns.Bounds", Me.Bounds)
        End If
    End Sub

    Private Sub mainPanel_PanelClosing(ByVal result As DialogResult, ByVal state As Object)
        Me.DialogResult = result
        Me.Close()
    End Sub
End Class
