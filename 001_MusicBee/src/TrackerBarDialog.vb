''' <summary>
''' A small modal dialog with one slider between two captions, used to set a DSP level (stereo
''' enhancer level, tempo). Prompt returns the slider's value on Save and the starting value
''' otherwise. ValueChanged reports each move of the slider while the dialog is open, with the
''' state passed to Prompt.
''' </summary>
Friend NotInheritable Class TrackerBarDialog
    Inherits Controls.Form

    Public Shared Event ValueChanged(ByVal state As Object, ByVal value As Integer)

    Private ReadOnly mainPanel As New Controls.DesignerPanel
    Private ReadOnly promptLabel As New Controls.Label
    Private ReadOnly valueBar As New TrackBar
    Private ReadOnly minimumLabel As New Controls.Label
    Private ReadOnly maximumLabel As New Controls.Label
    Private ReadOnly actionButton As New Controls.Button
    Private ReadOnly closeButton As New Controls.Button
    Private ReadOnly state As Object
    Private ReadOnly promptText As String
    Private ReadOnly showPercentage As Boolean

    Private Sub New(ByVal title As String, ByVal state As Object, ByVal userPrompt As String, ByVal minimum As Integer, ByVal minimumText As String, ByVal maximum As Integer, ByVal maximumText As String, ByVal tickFrequency As Integer, ByVal value As Integer, ByVal showPercentage As Boolean)
        MyBase.New(False)
        Me.Text = title
        Me.state = state
        Me.promptText = userPrompt
        Me.showPercentage = showPercentage
        Me.ShowInTaskbar = False
        Me.DisableControlsBox()

        Me.promptLabel.Location = New Point(12, 12)
        Me.valueBar.Bounds = New Rectangle(8, 32, 304, 45)
        Me.valueBar.Minimum = minimum
        Me.valueBar.Maximum = maximum
        Me.valueBar.TickFrequency = tickFrequency
        Me.valueBar.LargeChange = tickFrequency
        Me.valueBar.Value = Math.Max(minimum, Math.Min(maximum, value))
        Me.minimumLabel.Text = minimumText
        Me.minimumLabel.Location = New Point(12, 80)
        Me.maximumLabel.Text = maximumText
        Me.maximumLabel.Location = New Point(260, 80)
        Me.actionButton.Text = Localisation.SaveValue
        Me.actionButton.Bounds = New Rectangle(156, 108, 75, 21)
        Me.actionButton.DialogResult = DialogResult.OK
        Me.closeButton.Text = Localisation.CancelValue
        Me.closeButton.Bounds = New Rectangle(237, 108, 75, 21)
        Me.closeButton.DialogResult = DialogResult.Cancel
        Me.ShowValue()

        Me.mainPanel.Size = New Size(320, 138)
        Me.mainPanel.Controls.AddRange(New Control() {Me.promptLabel, Me.valueBar, Me.minimumLabel, Me.maximumLabel, Me.actionButton, Me.closeButton})
        Me.mainPanel.Initialise()
        Me.actionButton.Initialise()
        Me.closeButton.Initialise()
        Me.mainPanel.ScaleToFont()
        ' The maximum caption ends at the slider's right end.
        Me.maximumLabel.Left = Me.valueBar.Right - Me.maximumLabel.Width - 4
        Me.mainPanel.Location = Me.SetClientSize(Me.mainPanel.Size)
        Me.Controls.Add(Me.mainPanel)
        Me.AcceptButton = Me.actionButton
        Me.CancelButton = Me.closeButton

        AddHandler Me.valueBar.ValueChanged, AddressOf Me.valueBar_ValueChanged
    End Sub

    ''' <summary>
    ''' Shows the dialog at location (in the owner's client coordinates) and returns the chosen
    ''' value, or value itself when the dialog is cancelled.
    ''' </summary>
    Public Shared Function Prompt(ByVal owner As Form, ByVal location As Point, ByVal title As String, ByVal state As Object, ByVal userPrompt As String, ByVal minimum As Integer, ByVal minimumText As String, ByVal maximum As Integer, ByVal maximumText As String, ByVal tickFrequency As Integer, ByVal value As Integer, ByVal showPercentage As Boolean) As Integer
        Using dialog As New TrackerBarDialog(title, state, userPrompt, minimum, minimumText, maximum, maximumText, tickFrequency, value, showPercentage)
            SetBoundedLocation(dialog, If(owner Is Nothing, location, owner.PointToScreen(location)), True)
            If dialog.ShowDialog(owner) = DialogResult.OK Then Return dialog.valueBar.Value
            ' A cancelled dialog puts a live-updated value back.
            If dialog.valueBar.Value <> value Then RaiseEvent ValueChanged(state, value)
            Return value
        End Using
    End Function

    Private Sub ShowValue()
        Me.promptLabel.Text = If(Me.showPercentage, Me.promptText & " " & Me.valueBar.Value & "%", Me.promptText)
    End Sub

    Private Sub valueBar_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.ShowValue()
        RaiseEvent ValueChanged(Me.state, Me.valueBar.Value)
    End Sub

End Class
