' Hosts a CdRipperPanel in a resizable dialog and keeps the dialog's bounds under the "Rip.Bounds"
' dialog setting. Saved bounds are restored on construction and written back on every later resize
' or move. The panel ends the dialog by raising PanelClosing, which sets the dialog result. A user
' or owner close while the panel is active must first be confirmed.
Imports System.ComponentModel
Imports MusicBee.Controls
Imports MusicBee.Media

Friend NotInheritable Class CdRipperDialog
    Inherits Form

    Public Sub New()
        MyBase.New(True)

        Me.DisableControlsBox()

        Me.Text = Localisation.GetTranslation("Main.menu.RiCD", "Rip CD")

        Me.mainPanel.Location = Me.SetClientSize(Me.mainPanel.Size)
        Me.Controls.Add(Me.mainPanel)

        ' The minimum size is the size just fitted around the panel, so the dialog can't shrink
        ' below it. isInitialised is set only afterwards, so resizes made while building are not
        ' saved as bounds.
        Me.MinimumSize = Me.Size
        Me.isInitialised = True

        'Use Last saved window size
        Dim savedBounds As Rectangle = Settings.DialogStateSettings.GetValue(Of Rectangle)("Rip.Bounds")
        If Not savedBounds.IsEmpty Then
            Me.Bounds = savedBounds
        Else
            Me.Location = MusicBeeApplication.DefaultWindowLocation
        End If

        ' When nothing was restored, or the saved size equals the minimum, the panel is given its
        ' default bounds here.
        If Me.Size = Me.MinimumSize Then
            Me.mainPanel.Bounds = DefaultPanelBounds
        End If
        Form.SetBoundedLocation(Me, Me.Location, True)

        AddHandler Me.mainPanel.PanelClosing, AddressOf Me.mainPanel_PanelClosing
        ' Cancel is the default, so a close that doesn't come through PanelClosing reports
        ' cancellation.
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' The prompt appears only while the panel is active and only for user or owner closes.
        ' Other close reasons go ahead without asking. Any answer other than Yes keeps the dialog
        ' open.
        If Me.mainPanel.IsActive Then
            If e.CloseReason = CloseReason.UserClosing OrElse e.CloseReason = CloseReason.FormOwnerClosing Then
                If ConfirmationDialog.ShowPrompt(MessageBoxIcon.Exclamation, Localisation.GetTranslation("Rip.msg.Fasbr-dywt", "Files are still being ripped - do you want to abort the rip?"), MessageBoxButtons.YesNo, DialogResult.No) <> DialogResult.Yes Then
                    e.Cancel = True
                End If
            End If
        End If
        ' The panel hears about the close only once it is certain to go ahead.
        If Not e.Cancel Then
            Me.mainPanel.OnFormClosing(e)
        End If
    End Sub
    Protected Overrides Sub OnLayoutSizeChanged(ByVal invalidatedHorizontalArea As Rectangle, ByVal invalidatedVerticalArea As Rectangle)
        If Me.isInitialised Then
            ' After construction, each layout size change refits the panel and saves the new
            ' bounds for the next time the dialog opens.
            Me.mainPanel.Bounds = Me.DefaultPanelBounds
            Settings.DialogStateSettings.SetValue(Of Rectangle)("Rip.Bounds", Me.Bounds)
            Me.Invalidate()
        End If
    End Sub
    Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
        ' Minimised bounds are not saved, so the dialog isn't later restored to a minimised
        ' position.
        If Me.IsHandleCreated AndAlso Me.WindowState <> FormWindowState.Minimized Then
            Settings.DialogStateSettings.SetValue(Of Rectangle)("Rip.Bounds", Me.Bounds)
        End If
    End Sub
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Settings.CurrentTheme.Colors.InputPanel.Default.FillRectangle(e.Graphics, Me.ClientRectangle)
    End Sub
    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        ' The dialog is painted before the panel completes its initialisation, so the window is
        ' visible while that work runs.
        Me.Update()
        Me.mainPanel.CompleteInitialisation()
    End Sub
    ''' <summary>
    ''' The panel's chosen result becomes the dialog's result before the close runs through
    ''' OnFormClosing.
    ''' </summary>
    Private Sub mainPanel_PanelClosing(ByVal result As DialogResult, ByVal state As Object)
        Me.DialogResult = result
        Me.Close()
    End Sub

    Public ReadOnly Property IsActive() As Boolean
        Get
            Return Me.mainPanel.IsActive
        End Get
    End Property
    Public Sub Load(ByVal cdDrive As CdStorage)
        Me.mainPanel.Load(cdDrive)
    End Sub

    Private isInitialised As Boolean = False
    Private ReadOnly mainPanel As New CdRipperPanel(Me)
    Private ReadOnly mouseHandler As New MouseMessageFilter(Me)

End Class
