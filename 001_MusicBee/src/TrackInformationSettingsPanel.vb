''' <summary>
''' The content of TrackInformationSettingsEditor: the lines of the Track Information panel and,
''' unless fieldsOnly, its other display options. Save writes them to
''' PanelConfiguration.TrackInformationPanel, tells the editor to apply them and closes with OK;
''' Close closes with Cancel and keeps the settings as they were.
''' </summary>
Friend NotInheritable Class TrackInformationSettingsPanel
    Inherits Controls.SettingsPanel

    ''' <summary>
    ''' Builds the editor's settings form and wires it to the live settings. The constructor loads
    ''' the current Track Information layout into a TrackInformationFieldsPanel with prompts and,
    ''' unless fieldsOnly, copies the other options into check boxes. It then stacks everything from
    ''' the top down. UpdateConfiguration copies the controls back, and the Save button runs it
    ''' before notifying the editor.
    ''' </summary>
    Private ReadOnly editor As TrackInformationSettingsEditor
    Private ReadOnly fieldsOnly As Boolean
    Private ReadOnly trackFieldsPanel As New TrackInformationFieldsPanel(True)
    Private ReadOnly splitMultiValueTags As New Controls.CheckBox
    Private ReadOnly showWikipediaLink As New Controls.CheckBox
    Private ReadOnly showGoogleLink As New Controls.CheckBox
    Private ReadOnly showHypemLink As New Controls.CheckBox
    Private ReadOnly actionButton As New Controls.Button
    Private ReadOnly closeButton As New Controls.Button

    Public Sub New(ByVal editor As TrackInformationSettingsEditor, ByVal fieldsOnly As Boolean)
        MyBase.New()
        Me.editor = editor
        Me.fieldsOnly = fieldsOnly

        Me.trackFieldsPanel.Location = New Point(16, 16)
        Me.Controls.Add(Me.trackFieldsPanel)
        ' The fields panel keeps this same Details object, so its Save later writes straight into
        ' the live settings; Close never calls it, so Cancel leaves the layout unchanged.
        Me.trackFieldsPanel.Load(Settings.PanelConfiguration.TrackInformationPanel.Details)
        ' top is a running y position, for example with the fields panel's Bottom at 202: check
        ' boxes at 214, 233, 252 and 271, then buttons at 298 (214 + 4 × 19 + 8).
        Dim top As Integer = Me.trackFieldsPanel.Bottom + 12
        If Not fieldsOnly Then
            Dim options = New Controls.CheckBox() {Me.splitMultiValueTags, Me.showWikipediaLink, Me.showGoogleLink, Me.showHypemLink}
            Me.splitMultiValueTags.Text = Localisation.GetTranslation("TrIn.msg.SpMuVa", "show multi-value tags on separate lines")
            Me.showWikipediaLink.Text = Localisation.GetTranslation("TrIn.msg.ShWiLi", "show Wikipedia link")
            Me.showGoogleLink.Text = Localisation.GetTranslation("TrIn.msg.ShGoLi", "show Google link")
            Me.showHypemLink.Text = Localisation.GetTranslation("TrIn.msg.ShHyLi", "show Hype Machine link")
            Me.splitMultiValueTags.Checked = Settings.PanelConfiguration.TrackInformationPanel.Details.SplitMultiValueTags
            Me.showWikipediaLink.Checked = Settings.PanelConfiguration.TrackInformationPanel.ShowWikipediaLink
            Me.showGoogleLink.Checked = Settings.PanelConfiguration.TrackInformationPanel.ShowGoogleLink
            Me.showHypemLink.Checked = Settings.PanelConfiguration.TrackInformationPanel.ShowHypemLink
            For Each box In options
                box.Location = New Point(16, top)
                Me.Controls.Add(box)
                top += 19
            Next
            top += 8
        End If

        ' Buttons sit at the right: Close ends 16 pixels from the edge and Save ends 10 pixels
        ' left of Close (width - 176 + 75 = width - 101).
        Dim width As Integer = Me.trackFieldsPanel.Right + 16
        Me.closeButton.Text = Localisation.CloseValue
        Me.closeButton.Bounds = New Rectangle(width - 91, top, 75, 21)
        Me.actionButton.Text = Localisation.SaveValue
        Me.actionButton.Bounds = New Rectangle(width - 176, top, 75, 21)
        Me.Controls.AddRange(New Control() {Me.actionButton, Me.closeButton})
        Me.actionButton.Initialise()
        Me.closeButton.Initialise()
        ' The height leaves 12 pixels below the 21-pixel buttons.
        Me.Size = New Size(width, top + 21 + 12)
        Me.ScaleToFont()

        AddHandler Me.actionButton.Click, AddressOf Me.actionButton_Click
        AddHandler Me.closeButton.Click, AddressOf Me.closeButton_Click
    End Sub

    Public Overrides Sub UpdateConfiguration()
        Me.trackFieldsPanel.Save()
        ' With fieldsOnly the check boxes were never loaded or shown, so their stored settings are
        ' left as they were.
        If Not Me.fieldsOnly Then
            Settings.PanelConfiguration.TrackInformationPanel.Details.SplitMultiValueTags = Me.splitMultiValueTags.Checked
            Settings.PanelConfiguration.TrackInformationPanel.ShowWikipediaLink = Me.showWikipediaLink.Checked
            Settings.PanelConfiguration.TrackInformationPanel.ShowGoogleLink = Me.showGoogleLink.Checked
            Settings.PanelConfiguration.TrackInformationPanel.ShowHypemLink = Me.showHypemLink.Checked
        End If
    End Sub

    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The settings must be written before the editor is told to apply them, or it would apply
        ' the old values.
        Me.UpdateConfiguration()
        Me.editor.OnApplyChanges()
        Me.OnPanelClosing(DialogResult.OK)
    End Sub

    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.OnPanelClosing(DialogResult.Cancel)
    End Sub

End Class
