Imports MusicBee.Controls

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class ArtworkSaveAsPanel
  Inherits DesignerPanel

  Protected Overloads Overrides Sub Dispose(disposing As Boolean)
    Try
      Me.isClosing = True
      If Me.boldUnderline IsNot Fonts.Underline Then
        Me.boldUnderline.Dispose()
        Me.boldUnderline = Nothing
      End If
      Me.Abort()
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

#Region "Windows Form Designer generated code"

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.
  'Do not modify it using the code editor.
  Private linkToCopyOption As CheckBox
  Private actionButton As Controls.Button
  Private closeButton As Controls.Button
  Private linkPictureCheck As CheckBox
  Private linkToSourceOption As CheckBox
  Private embedInFileCheck As CheckBox
  Private organisedCopyLocation As Controls.TextBox
  Private dontAskCheck As CheckBox
  Private primaryPicture As PictureBox
  Private sourceLocation As Controls.TextBox
  Private headerLabel As Controls.Label
  Private linkToFolderThumb As CheckBox
  Private saveToPanel As Panel
  Private artworkSelectorPanel As Panel
  Private separatorLine As Line
  Private Sub InitializeComponent()
    Me.saveToPanel = New MusicBee.Controls.Panel
    Me.headerLabel = New MusicBee.Controls.Label
    Me.closeButton = New MusicBee.Controls.Button
    Me.linkToFolderThumb = New MusicBee.Controls.CheckBox
    Me.actionButton = New MusicBee.Controls.Button
    Me.linkToCopyOption = New MusicBee.Controls.CheckBox
    Me.sourceLocation = New MusicBee.Controls.TextBox
    Me.linkPictureCheck = New MusicBee.Controls.CheckBox
    Me.primaryPicture = New MusicBee.Controls.PictureBox
    Me.linkToSourceOption = New MusicBee.Controls.CheckBox
    Me.dontAskCheck = New MusicBee.Controls.CheckBox
    Me.embedInFileCheck = New MusicBee.Controls.CheckBox
    Me.organisedCopyLocation = New MusicBee.Controls.TextBox
    Me.artworkSelectorPanel = New MusicBee.Controls.Panel
    Me.separatorLine = New MusicBee.Controls.Line
    Me.saveToPanel.SuspendLayout()
    Me.artworkSelectorPanel.SuspendLayout()
    Me.SuspendLayout()
    '
    'saveToPanel
    '
    Me.saveToPanel.Bounds = New System.Drawing.Rectangle(0, 122, 448, 268)
    Me.saveToPanel.Controls.Add(Me.headerLabel)
    Me.saveToPanel.Controls.Add(Me.closeButton)
    Me.saveToPanel.Controls.Add(Me.linkToFolderThumb)
    Me.saveToPanel.Controls.Add(Me.actionButton)
    Me.saveToPanel.Controls.Add(Me.linkToCopyOption)
    Me.saveToPanel.Controls.Add(Me.sourceLocation)
    Me.saveToPanel.Controls.Add(Me.linkPictureCheck)
    Me.saveToPanel.Controls.Add(Me.primaryPicture)
    Me.saveToPanel.Controls.Add(Me.linkToSourceOption)
    Me.saveToPanel.Controls.Add(Me.dontAskCheck)
    Me.saveToPanel.Controls.Add(Me.embedInFileCheck)
    Me.saveToPanel.Controls.Add(Me.organisedCopyLocation)
    Me.saveToPanel.Name = "saveToPanel"
    Me.saveToPanel.TabIndex = 1
    '
    'headerLabel
    '
    Me.headerLabel.Bounds = New System.Drawing.Rectangle(9, 9, 83, 13)
    Me.headerLabel.Name = "headerLabel"
    Me.headerLabel.Text = "save artwork to:"
    '
    'closeButton
    '
    Me.closeButton.Bounds = New System.Drawing.Rectangle(370, 239, 70, 21)
    Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.closeButton.Name = "closeButton"
    Me.closeButton.Text = "Cancel"
    '
    'linkToFolderThumb
    '
    Me.linkToFolderThumb.Bounds = New System.Drawing.Rectangle(26, 119, 106, 13)
    Me.linkToFolderThumb.Enabled = False
    Me.linkToFolderThumb.Name = "linkToFolderThumb"
    Me.linkToFolderThumb.ShowFocusCues = False
    Me.linkToFolderThumb.TabIndex = 0
    Me.linkToFolderThumb.TabStop = False
    Me.linkToFolderThumb.Tag = ""
    Me.linkToFolderThumb.Text = "save to folder.jpg"
    '
    'actionButton
    '
    Me.actionButton.Bounds = New System.Drawing.Rectangle(290, 239, 70, 21)
    Me.actionButton.Name = "actionButton"
    Me.actionButton.Text = "OK"
    '
    'linkToCopyOption
    '
    Me.linkToCopyOption.Bounds = New System.Drawing.Rectangle(26, 145, 208, 13)
    Me.linkToCopyOption.Enabled = False
    Me.linkToCopyOption.Name = "linkToCopyOption"
    Me.linkToCopyOption.ShowFocusCues = False
    Me.linkToCopyOption.TabIndex = 0
    Me.linkToCopyOption.TabStop = False
    Me.linkToCopyOption.Tag = ""
    Me.linkToCopyOption.Text = "link to an organised copy of the picture"
    '
    'sourceLocation
    '
    CType(Me.sourceLocation, Controls.Panel).Bounds = New System.Drawing.Rectangle(45, 203, 396, 19)
    Me.sourceLocation.Enabled = False
    Me.sourceLocation.Name = "sourceLocation"
    Me.sourceLocation.ReadOnly = True
    Me.sourceLocation.TabIndex = 0
    Me.sourceLocation.TabStop = False
    '
    'linkPictureCheck
    '
    Me.linkPictureCheck.Bounds = New System.Drawing.Rectangle(9, 94, 185, 13)
    Me.linkPictureCheck.Name = "linkPictureCheck"
    Me.linkPictureCheck.TabIndex = 3
    Me.linkPictureCheck.Text = "link the picture to this music track:"
    '
    'primaryPicture
    '
    Me.primaryPicture.AllowDrop = True
    Me.primaryPicture.AllowShowFullPicture = True
    Me.primaryPicture.Bounds = New System.Drawing.Rectangle(295, 4, 145, 145)
    Me.primaryPicture.Name = "primaryPicture"
    CType(Me.primaryPicture, System.Windows.Forms.Control).TabIndex = 0
    CType(Me.primaryPicture, System.Windows.Forms.Control).TabStop = False
    '
    'linkToSourceOption
    '
    Me.linkToSourceOption.Bounds = New System.Drawing.Rectangle(26, 186, 170, 13)
    Me.linkToSourceOption.Enabled = False
    Me.linkToSourceOption.Name = "linkToSourceOption"
    Me.linkToSourceOption.ShowFocusCues = False
    Me.linkToSourceOption.TabIndex = 0
    Me.linkToSourceOption.TabStop = False
    Me.linkToSourceOption.Tag = ""
    Me.linkToSourceOption.Text = "or link to the original picture file"
    '
    'dontAskCheck
    '
    Me.dontAskCheck.Bounds = New System.Drawing.Rectangle(9, 243, 222, 13)
    Me.dontAskCheck.Name = "dontAskCheck"
    Me.dontAskCheck.TabIndex = 7
    Me.dontAskCheck.Text = "choose the same next time without asking"
    '
    'embedInFileCheck
    '
    Me.embedInFileCheck.Bounds = New System.Drawing.Rectangle(9, 41, 185, 13)
    Me.embedInFileCheck.Name = "embedInFileCheck"
    Me.embedInFileCheck.TabIndex = 1
    Me.embedInFileCheck.Text = "embed the picture in the music file"
    '
    'organisedCopyLocation
    '
    CType(Me.organisedCopyLocation, Controls.Panel).Bounds = New System.Drawing.Rectangle(45, 163, 396, 19)
    Me.organisedCopyLocation.Enabled = False
    Me.organisedCopyLocation.Name = "organisedCopyLocation"
    Me.organisedCopyLocation.ReadOnly = True
    Me.organisedCopyLocation.TabIndex = 0
    Me.organisedCopyLocation.TabStop = False
    '
    'artworkSelectorPanel
    '
    Me.artworkSelectorPanel.Bounds = New System.Drawing.Rectangle(-2, 0, 450, 115)
    Me.artworkSelectorPanel.Controls.Add(Me.separatorLine)
    Me.artworkSelectorPanel.Name = "artworkSelectorPanel"
    Me.artworkSelectorPanel.TabIndex = 0
    Me.artworkSelectorPanel.TabStop = False
    '
    'separatorLine
    '
    Me.separatorLine.Bounds = New System.Drawing.Rectangle(5, 114, 440, 1)
    Me.separatorLine.Name = "separatorLine"
    '
    'ArtworkSaveAsPanel
    '
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
    Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.Controls.Add(Me.saveToPanel)
    Me.Controls.Add(Me.artworkSelectorPanel)
    Me.Name = "ArtworkSaveAsPanel"
    Me.Size = New System.Drawing.Size(453, 397)
    Me.saveToPanel.ResumeLayout(False)
    Me.saveToPanel.PerformLayout()
    Me.artworkSelectorPanel.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub

#End Region

End Class
