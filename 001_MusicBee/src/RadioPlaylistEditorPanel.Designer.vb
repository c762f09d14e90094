Imports System.ComponentModel
Imports MusicBee.Controls

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend NotInheritable Class RadioPlaylistEditorPanel
    Inherits MusicBee.Controls.DesignerPanel

    Private actionButton As MusicBee.Controls.Button
    Private closeButton As MusicBee.Controls.Button
    Private infoLabel As MusicBee.Controls.Label
    Private playlistLabel As MusicBee.Controls.Label
    Private trackCountLabel As MusicBee.Controls.Label
    Private addCriteriaButton As MusicBee.Controls.Button
    Private minimumArtistGap As MusicBee.Controls.TextBox
    Private minimumArtistGapLabel As MusicBee.Controls.Label
    Private reorderLabel As MusicBee.Controls.Label
    Private playRandomly As MusicBee.Controls.RadioButton
    Private playInSequence As MusicBee.Controls.RadioButton
    Private playSequenceLabel As MusicBee.Controls.Label
    Private view As MusicBee.Controls.ComboBox
    Private viewLabel As MusicBee.Controls.Label

    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As ComponentResourceManager = New ComponentResourceManager(GetType(RadioPlaylistEditorPanel))
        Me.playRandomly = New MusicBee.Controls.RadioButton()
        Me.playInSequence = New MusicBee.Controls.RadioButton()
        Me.playSequenceLabel = New MusicBee.Controls.Label()
        Me.reorderLabel = New MusicBee.Controls.Label()
        Me.minimumArtistGap = New MusicBee.Controls.TextBox()
        Me.minimumArtistGapLabel = New MusicBee.Controls.Label()
        Me.addCriteriaButton = New MusicBee.Controls.Button()
        Me.trackCountLabel = New MusicBee.Controls.Label()
        Me.playlistLabel = New MusicBee.Controls.Label()
        Me.infoLabel = New MusicBee.Controls.Label()
        Me.closeButton = New MusicBee.Controls.Button()
        Me.actionButton = New MusicBee.Controls.Button()
        Me.view = New MusicBee.Controls.ComboBox()
        Me.viewLabel = New MusicBee.Controls.Label()
        Me.SuspendLayout()
        '
        'playRandomly
        '
        Me.playRandomly.Bounds = New System.Drawing.Rectangle(316, 103, 186, 13)
        Me.playRandomly.Name = "playRandomly"
        Me.playRandomly.TabIndex = 3
        Me.playRandomly.Text = "select from the entire mix randomly"
        '
        'playInSequence
        '
        Me.playInSequence.Bounds = New System.Drawing.Rectangle(110, 103, 166, 13)
        Me.playInSequence.Name = "playInSequence"
        Me.playInSequence.TabIndex = 2
        Me.playInSequence.Text = "play each criteria in sequence"
        '
        'playSequenceLabel
        '
        Me.playSequenceLabel.Bounds = New System.Drawing.Rectangle(19, 103, 79, 13)
        Me.playSequenceLabel.Name = "playSequenceLabel"
        Me.playSequenceLabel.Text = "play sequence:"
        '
        'reorderLabel
        '
        Me.reorderLabel.Bounds = New System.Drawing.Rectangle(248, 153, 298, 13)
        Me.reorderLabel.Name = "reorderLabel"
        Me.reorderLabel.Text = "to reorder, press Alt Up/Down in one of the track count boxes"
        Me.reorderLabel.Visible = false
        '
        'minimumArtistGap
        '
        Me.minimumArtistGap.Bounds = New System.Drawing.Rectangle(196, 79, 35, 19)
        Me.minimumArtistGap.EditMask = MusicBee.Controls.StandardEditMask.Integer
        Me.minimumArtistGap.Name = "minimumArtistGap"
        Me.minimumArtistGap.TabIndex = 1
        '
        'minimumArtistGapLabel
        '
        Me.minimumArtistGapLabel.Bounds = New System.Drawing.Rectangle(19, 81, 168, 13)
        Me.minimumArtistGapLabel.Name = "minimumArtistGapLabel"
        Me.minimumArtistGapLabel.Text = "gap before same artist can repeat:"
        '
        'addCriteriaButton
        '
        Me.addCriteriaButton.Bounds = New System.Drawing.Rectangle(19, 152, 90, 17)
        Me.addCriteriaButton.Name = "addCriteriaButton"
        Me.addCriteriaButton.Text = "Add Criteria"
        '
        'trackCountLabel
        '
        Me.trackCountLabel.Bounds = New System.Drawing.Rectangle(490, 128, 61, 13)
        Me.trackCountLabel.Name = "trackCountLabel"
        Me.trackCountLabel.Text = "track count"
        '
        'playlistLabel
        '
        Me.playlistLabel.Bounds = New System.Drawing.Rectangle(19, 128, 110, 13)
        Me.playlistLabel.Name = "playlistLabel"
        Me.playlistLabel.Text = "track selection criteria"
        '
        'infoLabel
        '
        Me.infoLabel.AutoSize = false
        Me.infoLabel.Bounds = New System.Drawing.Rectangle(19, 19, 557, 30)
        Me.infoLabel.Name = "infoLabel"
        Me.infoLabel.Text = resources.GetString("infoLabel.Text")
        Me.infoLabel.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.infoLabel.TextTrimStyle = MusicBee.TextTrimStyle.WordBreak
        '
        'closeButton
        '
        Me.closeButton.Bounds = New System.Drawing.Rectangle(509, 208, 70, 21)
        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.closeButton.Name = "closeButton"
        Me.closeButton.Text = "Cancel"
        '
        'actionButton
        '
        Me.actionButton.Bounds = New System.Drawing.Rectangle(429, 208, 70, 21)
        Me.actionButton.Name = "actionButton"
        Me.actionButton.Text = "OK"
        '
        'view
        '
        Me.view.Bounds = New System.Drawing.Rectangle(121, 55, 155, 19)
        Me.view.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.view.MaxDropDownItems = 16
        Me.view.Name = "view"
        Me.view.TabIndex = 0
        '
        'viewLabel
        '
        Me.viewLabel.Bounds = New System.Drawing.Rectangle(20, 57, 95, 13)
        Me.viewLabel.Name = "viewLabel"
        Me.viewLabel.Text = "display using view:"
        '
        'RadioPlaylistEditorPanel
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.view)
        Me.Controls.Add(Me.viewLabel)
        Me.Controls.Add(Me.playRandomly)
        Me.Controls.Add(Me.playInSequence)
        Me.Controls.Add(Me.playSequenceLabel)
        Me.Controls.Add(Me.reorderLabel)
        Me.Controls.Add(Me.minimumArtistGap)
        Me.Controls.Add(Me.minimumArtistGapLabel)
        Me.Controls.Add(Me.addCriteriaButton)
        Me.Controls.Add(Me.trackCountLabel)
        Me.Controls.Add(Me.playlistLabel)
        Me.Controls.Add(Me.infoLabel)
        Me.Controls.Add(Me.closeButton)
        Me.Controls.Add(Me.actionButton)
        Me.Name = "RadioPlaylistEditorPanel"
        Me.Size = New System.Drawing.Size(603, 247)
        Me.ResumeLayout(false)
        Me.PerformLayout()

    End Sub

End Class
