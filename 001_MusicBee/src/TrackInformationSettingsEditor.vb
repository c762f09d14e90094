''' <summary>
''' Shows a TrackInformationSettingsPanel in a form, reopening it at the last saved position. The
''' panel ends the dialog through PanelClosing, whose result becomes the DialogResult.
''' OnApplyChanges relays an ApplyChanges event to subscribers.
''' </summary>
Friend NotInheritable Class TrackInformationSettingsEditor
    Inherits Controls.Form

#Region "Class Member Declarations"
    Public Event ApplyChanges As EventHandler

    Private ReadOnly mainPanel As TrackInformationSettingsPanel
#End Region

#Region "Constructor & Destructor"
    Public Sub New(pt As Point, Optional fieldsOnly As Boolean = False)
        Me.Text = Localisation.GetTranslation("Main.msg.TrIn", "Track Information")

        Me.mainPanel = New TrackInformationSettingsPanel(Me, fieldsOnly)
        Me.mainPanel.Location = Me.SetClientSize(Me.mainPanel.Size)
        Me.Controls.Add(Me.mainPanel)

        Dim rect As Rectangle = Settings.DialogStateSettings.GetValue(Of Rectangle)("TrIn.Bounds")

        ' When the stored bounds are empty, the caller's point is kept.
        If Not rect.IsEmpty Then
            pt = rect.Location
        End If

        SetBoundedLocation(Me, pt, True)

        AddHandler Me.mainPanel.PanelClosing, AddressOf Me.mainPanel_PanelClosing

        ' Cancel is the default result, so closing other than through the panel reports Cancel.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub
#End Region

#Region "Event Handlers"
    Private Sub mainPanel_PanelClosing(result As DialogResult, state As Object)
        Me.DialogResult = result

        Me.Close()
    End Sub
#End Region

#Region "Others"
    Public Sub OnApplyChanges()
        RaiseEvent ApplyChanges(Me, EventArgs.Empty)
    End Sub
#End Region

#Region "Private Methods"
    Protected Overrides Sub OnLocationChanged(e As EventArgs)
        ' Moves before the handle exists or while minimized do not replace the saved bounds.
        If Me.IsHandleCreated AndAlso Me.WindowState <> FormWindowState.Minimized Then
            Settings.DialogStateSettings.SetValue(Of Rectangle)("TrIn.Bounds", Me.Bounds)
        End If

        MyBase.OnLocationChanged(e)
    End Sub
#End Region
End Class
