' Shows a volume-analysis panel in a resizable dialog whose bounds are saved under "Vol.Bounds"
' and restored on the next open. The panel does the work. The dialog passes Load on to it, closes
' with whatever result the panel reports through PanelClosing, and asks for confirmation before a
' user or owner close while the panel is still active.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Friend NotInheritable Class VolumeAnalysisDialog
    Inherits Controls.Form
    ''' <summary>
    ''' Stays False while the constructor sizes the form, so OnLayoutSizeChanged ignores those early
    ''' changes and does not store them as the saved bounds.
    ''' </summary>
    Private isInitialised As Boolean = False
    Private ReadOnly mainPanel As New VolumeAnalysisPanel(Me)
    Private ReadOnly mouseHandler As New MouseMessageFilter(Me)

    Public Sub New()
        MyBase.New(True)

        DisableControlsBox()
        Text = Localisation.GetTranslation("Vol.frm.8957FA87", "Analyse Volume")
        mainPanel.Location = SetClientSize(mainPanel.Size)
        Controls.Add(mainPanel)
        ' The dialog cannot be shrunk below the size it has once it fits the panel.
        MinimumSize = Size
        isInitialised = True

        Dim rect As Rectangle = Settings.DialogStateSettings.GetValue(Of Rectangle)("Vol.Bounds")
        ' An empty rectangle means no bounds were ever saved, so the default application window
        ' location is used instead.
        If Not rect.IsEmpty Then
            Bounds = rect
        Else
            Location = MusicBeeApplication.DefaultWindowLocation
        End If
        If Size = MinimumSize Then mainPanel.Bounds = DefaultPanelBounds
        SetBoundedLocation(Me, Location, True)
        AddHandler mainPanel.PanelClosing, AddressOf mainPanel_PanelClosing
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' Only user or owner closes raise the prompt; other close reasons proceed even while
        ' analysis runs, and answering anything but Yes keeps the dialog open.
        If mainPanel.IsActive AndAlso (e.CloseReason = CloseReason.UserClosing OrElse e.CloseReason = CloseReason.FormOwnerClosing) Then
            If MusicBee.Controls.ConfirmationDialog.ShowPrompt(MessageBoxIcon.Exclamation, Localisation.GetTranslation("Vol.msg.Fasba-dywt", "Files are still being analysed - do you want to abort the process?"), MessageBoxButtons.YesNo, DialogResult.No) <> DialogResult.Yes Then e.Cancel = True
        End If
    End Sub

    Public Sub Load(ByVal files As List(Of Media.MediaFile), ByVal mode As VolumeAdjustmentMode)
        mainPanel.Load(files, mode)
    End Sub

    Private Sub mainPanel_PanelClosing(ByVal result As DialogResult, state As Object)
        DialogResult = result
        Close()
    End Sub

    Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
        ' Bounds are not stored while minimised or before the window handle exists.
        If IsHandleCreated AndAlso (WindowState <> FormWindowState.Minimized) Then Settings.DialogStateSettings.SetValue(Of Rectangle)("Vol.Bounds", Bounds)
    End Sub

    Protected Overrides Sub OnLayoutSizeChanged(ByVal invalidatedHorizontalArea As Rectangle, ByVal invalidatedVerticalArea As Rectangle)
        If Not isInitialised Then Return
        mainPanel.Bounds = DefaultPanelBounds
        Settings.DialogStateSettings.SetValue(Of Rectangle)("Vol.Bounds", Bounds)
        Invalidate()
    End Sub

End Class
