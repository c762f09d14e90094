' Hosts the equaliser panel in a dialog whose position is remembered: every move stores the form
' bounds under "EQ.Bounds", and the constructor restores only the saved location, or, when that
' value is empty, places the form near the active window's centre, e.g. a window at Left 100,
' Width 800 gives x = 100 + 400 - 100 = 400. Escape closes the form, and the panel's closing event
' copies its result into the form's DialogResult.
Partial Friend NotInheritable Class EqualiserSettingsDialog

    Private ReadOnly mouseHandler As New MouseMessageFilter(Me)

    Public Sub New()
        Text = Localisation.GetTranslation("EQ.frm.80A8E668", "Equaliser and DSP Settings")
        mainPanel.Location = SetClientSize(mainPanel.Size)
        Controls.Add(mainPanel)

        Dim r As Rectangle = Settings.DialogStateSettings.GetValue(Of Rectangle)("EQ.Bounds")
        If Not r.IsEmpty Then
            SetBoundedLocation(Me, r.Location, True)
        Else
            Dim activeWindow As Form = MusicBeeApplication.ActiveWindow
            SetBoundedLocation(Me, New Point(activeWindow.Left + activeWindow.Width \ 2 - 100, activeWindow.Top + activeWindow.Height \ 2 - 200), True)
        End If

        AddHandler mainPanel.PanelClosing, New MusicBee.Controls.DesignerPanel.PanelClosingEventHandler(AddressOf Me.mainPanel_PanelClosing)
    End Sub

#Region "Canvas event handlers"

    Protected Overrides Sub OnLocationChanged(ByVal e As System.EventArgs)
        Settings.DialogStateSettings.SetValue("EQ.Bounds", Bounds)
        MyBase.OnLocationChanged(e)
    End Sub

#End Region

#Region "Keyboard event handlers"

    Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
        If keyData = Keys.Escape Then
            Close()
            Return True
        Else
            Return MyBase.ProcessDialogKey(keyData)
        End If
    End Function

#End Region

#Region "Panel event handlers"

    Private Sub mainPanel_PanelClosing(ByVal result As DialogResult, ByVal state As Object)
        DialogResult = result
    End Sub

#End Region

End Class
