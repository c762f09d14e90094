' Shows a CdBurnerPanel in a dialog sized to the panel and placed at the last saved position. The
' panel closes the dialog through PanelClosing, which supplies the dialog result, and finishes its
' setup once the form is shown. While the panel is active, a close by the user or the owner form
' needs confirmation.
Imports MusicBee.Controls
Imports MusicBee.Settings

Friend NotInheritable Class CdBurnerDialog
  Inherits Controls.Form

  Public Sub New()
    Text = Localisation.GetTranslation("Burn.msg.DiscBurn", "Disc Burner")
    mainPanel.Location = SetClientSize(mainPanel.Size)
    Controls.Add(mainPanel)
    AddHandler mainPanel.PanelClosing, AddressOf Me.mainPanel_PanelClosing
    Dim savedBounds As Rectangle = DialogStateSettings.GetValue(Of Rectangle)("Burn.Bounds")
    If Not savedBounds.IsEmpty Then
      SetBoundedLocation(Me, savedBounds.Location, True)
    Else
      SetBoundedLocation(Me, MusicBeeApplication.DefaultWindowLocation, True)
    End If
    ' Cancel stays the result unless the panel's closing event sets another.
    DialogResult = DialogResult.Cancel
  End Sub

  Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
    If IsActive Then
      If e.CloseReason = CloseReason.UserClosing OrElse e.CloseReason = CloseReason.FormOwnerClosing Then
        If ConfirmationDialog.ShowPrompt(MessageBoxIcon.Exclamation, Localisation.GetTranslation("Burn.msg.Fasbo-dywt", "Files are still being burnt - do you want to abort the burn process?"), MessageBoxButtons.YesNo, DialogResult.No) <> DialogResult.Yes Then
          ' Any answer but Yes keeps the dialog open.
          e.Cancel = True
        End If
      End If
    End If
  End Sub

  Public ReadOnly Property IsActive() As Boolean
    Get
      Return mainPanel.IsActive
    End Get
  End Property

  Protected Overrides Sub OnLocationChanged(e As EventArgs)
    ' Only the location of these saved bounds is reused when the dialog is next built.
    DialogStateSettings.SetValue(Of Rectangle)("Burn.Bounds", Me.Bounds)
  End Sub

  Protected Overrides Sub OnShown(e As EventArgs)
    mainPanel.CompleteInitialisation()
  End Sub

  ''' <summary>
  ''' Field initialisers run before the constructor body, so New can already use the panel.
  ''' </summary>
  Private ReadOnly mainPanel As New CdBurnerPanel(Me)

  Private Sub mainPanel_PanelClosing(result As DialogResult, state As Object)
    DialogResult = result
    Close()
  End Sub
End Class
