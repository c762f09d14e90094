<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend NotInheritable Class DuplicatesManagerPanel
  Inherits Controls.DesignerPanel

  Private actionButton As Controls.Button
  Private closeButton As Controls.Button
  Private introLabel As Controls.Label
  Private trackList As Controls.ListView
  Private markedDupesLabel As Controls.Label
  Private markedTracksList As Controls.ListView
  Private infoLabel3 As Controls.Label
  Private hideDuplicates As Controls.RadioButton
  Private unmarkButton As Controls.Button
  Private deleteDuplicates As Controls.RadioButton
  Private seperatorLine1 As Controls.Line
  Private substituteDuplicates As Controls.RadioButton
  Private actionLabel As Controls.Label
  Private optionsPanel As Controls.Panel
  Private noDuplicatesLabel As Controls.Label
  Private noExistingDuplicatesLabel As Controls.Label
  Private duplicatesInfoLabel As Controls.Label
  Private saveToPlaylist As Controls.RadioButton
  Private markedSelectAllCheck As Controls.CheckBox
  Private selectAllCheck As Controls.CheckBox

  Protected Overrides Sub Dispose(disposing As Boolean)
    If Not selectedTagsMenu Is Nothing Then selectedTagsMenu.Dispose()
    MyBase.Dispose(disposing)
  End Sub

  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.markedSelectAllCheck = New MusicBee.Controls.CheckBox()
    Me.selectAllCheck = New MusicBee.Controls.CheckBox()
    Me.noExistingDuplicatesLabel = New MusicBee.Controls.Label()
    Me.noDuplicatesLabel = New MusicBee.Controls.Label()
    Me.optionsPanel = New MusicBee.Controls.Panel()
    Me.closeButton = New MusicBee.Controls.Button()
    Me.actionButton = New MusicBee.Controls.Button()
    Me.saveToPlaylist = New MusicBee.Controls.RadioButton()
    Me.substituteDuplicates = New MusicBee.Controls.RadioButton()
    Me.deleteDuplicates = New MusicBee.Controls.RadioButton()
    Me.hideDuplicates = New MusicBee.Controls.RadioButton()
    Me.duplicatesInfoLabel = New MusicBee.Controls.Label()
    Me.actionLabel = New MusicBee.Controls.Label()
    Me.seperatorLine1 = New MusicBee.Controls.Line()
    Me.unmarkButton = New MusicBee.Controls.Button()
    Me.infoLabel3 = New MusicBee.Controls.Label()
    Me.markedDupesLabel = New MusicBee.Controls.Label()
    Me.markedTracksList = New MusicBee.Controls.ListView()
    Me.trackList = New MusicBee.Controls.ListView()
    Me.introLabel = New MusicBee.Controls.Label()
    Me.optionsPanel.SuspendLayout()
    Me.SuspendLayout()
    '
    'markedSelectAllCheck
    '
    Me.markedSelectAllCheck.AutoSize = False
    Me.markedSelectAllCheck.Bounds = New System.Drawing.Rectangle(10, 310, 13, 15)
    Me.markedSelectAllCheck.Name = "markedSelectAllCheck"
    Me.markedSelectAllCheck.ShowFocusCues = False
    Me.markedSelectAllCheck.TabIndex = 0
    Me.markedSelectAllCheck.TabStop = False
    '
    'selectAllCheck
    '
    Me.selectAllCheck.AutoSize = False
    Me.selectAllCheck.Bounds = New System.Drawing.Rectangle(10, 50, 13, 15)
    Me.selectAllCheck.Name = "selectAllCheck"
    Me.selectAllCheck.ShowFocusCues = False
    Me.selectAllCheck.TabIndex = 0
    Me.selectAllCheck.TabStop = False
    '
    'noExistingDuplicatesLabel
    '
    Me.noExistingDuplicatesLabel.Bounds = New System.Drawing.Rectangle(17, 332, 193, 13)
    Me.noExistingDuplicatesLabel.Name = "noExistingDuplicatesLabel"
    Me.noExistingDuplicatesLabel.Text = "No duplicate files are marked as hidden"
    Me.noExistingDuplicatesLabel.Visible = False
    '
    'noDuplicatesLabel
    '
    Me.noDuplicatesLabel.Bounds = New System.Drawing.Rectangle(17, 72, 222, 13)
    Me.noDuplicatesLabel.Name = "noDuplicatesLabel"
    Me.noDuplicatesLabel.Text = "No new duplicates found for the selected files"
    Me.noDuplicatesLabel.Visible = False
    '
    'optionsPanel
    '
    Me.optionsPanel.Bounds = New System.Drawing.Rectangle(7, 200, 732, 48)
    Me.optionsPanel.Controls.Add(Me.closeButton)
    Me.optionsPanel.Controls.Add(Me.actionButton)
    Me.optionsPanel.Controls.Add(Me.saveToPlaylist)
    Me.optionsPanel.Controls.Add(Me.substituteDuplicates)
    Me.optionsPanel.Controls.Add(Me.deleteDuplicates)
    Me.optionsPanel.Controls.Add(Me.hideDuplicates)
    Me.optionsPanel.Controls.Add(Me.duplicatesInfoLabel)
    Me.optionsPanel.Controls.Add(Me.actionLabel)
    Me.optionsPanel.Name = "optionsPanel"
    Me.optionsPanel.TabIndex = 1
    Me.optionsPanel.TabStop = False
    '
    'closeButton
    '
    Me.closeButton.Bounds = New System.Drawing.Rectangle(654, 24, 75, 21)
    Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.closeButton.Name = "closeButton"
    Me.closeButton.Text = "Cancel"
    '
    'actionButton
    '
    Me.actionButton.Bounds = New System.Drawing.Rectangle(654, 1, 75, 21)
    Me.actionButton.Name = "actionButton"
    Me.actionButton.Text = "Execute"
    '
    'saveToPlaylist
    '
    Me.saveToPlaylist.Bounds = New System.Drawing.Rectangle(495, 4, 94, 13)
    Me.saveToPlaylist.Name = "saveToPlaylist"
    Me.saveToPlaylist.TabIndex = 4
    Me.saveToPlaylist.Text = "save to playlist"
    '
    'substituteDuplicates
    '
    Me.substituteDuplicates.Bounds = New System.Drawing.Rectangle(279, 4, 200, 13)
    Me.substituteDuplicates.Name = "substituteDuplicates"
    Me.substituteDuplicates.TabIndex = 3
    Me.substituteDuplicates.Text = "replace with reference to the kept file"
    '
    'deleteDuplicates
    '
    Me.deleteDuplicates.Bounds = New System.Drawing.Rectangle(214, 4, 54, 13)
    Me.deleteDuplicates.Name = "deleteDuplicates"
    Me.deleteDuplicates.TabIndex = 2
    Me.deleteDuplicates.Text = "delete"
    '
    'hideDuplicates
    '
    Me.hideDuplicates.Bounds = New System.Drawing.Rectangle(108, 4, 96, 13)
    Me.hideDuplicates.Name = "hideDuplicates"
    Me.hideDuplicates.TabIndex = 1
    Me.hideDuplicates.Text = "hide duplicates"
    '
    'duplicatesInfoLabel
    '
    Me.duplicatesInfoLabel.Bounds = New System.Drawing.Rectangle(111, 23, 5, 15)
    Me.duplicatesInfoLabel.Name = "duplicatesInfoLabel"
    '
    'actionLabel
    '
    Me.actionLabel.Bounds = New System.Drawing.Rectangle(4, 4, 101, 13)
    Me.actionLabel.Name = "actionLabel"
    Me.actionLabel.Text = "duplicates handling:"
    '
    'seperatorLine1
    '
    Me.seperatorLine1.Bounds = New System.Drawing.Rectangle(3, 256, 738, 1)
    Me.seperatorLine1.Name = "seperatorLine1"
    '
    'unmarkButton
    '
    Me.unmarkButton.Bounds = New System.Drawing.Rectangle(156, 282, 115, 17)
    Me.unmarkButton.Name = "unmarkButton"
    Me.unmarkButton.Text = "Unmark Ticked Files"
    '
    'infoLabel3
    '
    Me.infoLabel3.Bounds = New System.Drawing.Rectangle(362, 18, 345, 13)
    Me.infoLabel3.Name = "infoLabel3"
    Me.infoLabel3.Text = "drag/drop tracks from one side to the other to keep/mark as a duplicate"
    '
    'markedDupesLabel
    '
    Me.markedDupesLabel.Bounds = New System.Drawing.Rectangle(7, 283, 142, 13)
    Me.markedDupesLabel.Name = "markedDupesLabel"
    Me.markedDupesLabel.Text = "duplicates marked as hidden"
    '
    'markedTracksList
    '
    Me.markedTracksList.AllowColumnReorder = False
    Me.markedTracksList.AllowColumnSorting = False
    Me.markedTracksList.Bounds = New System.Drawing.Rectangle(7, 305, 730, 141)
    Me.markedTracksList.CheckBoxes = True
    Me.markedTracksList.Name = "markedTracksList"
    Me.markedTracksList.OwnerDraw = True
    Me.markedTracksList.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
    Me.markedTracksList.ShowBorders = True
    Me.markedTracksList.TabIndex = 0
    Me.markedTracksList.TabStop = False
    '
    'trackList
    '
    Me.trackList.AllowColumnReorder = False
    Me.trackList.AllowColumnSorting = False
    Me.trackList.AllowDrop = True
    Me.trackList.Bounds = New System.Drawing.Rectangle(7, 45, 730, 141)
    Me.trackList.CheckBoxes = True
    Me.trackList.Name = "trackList"
    Me.trackList.OwnerDraw = True
    Me.trackList.SelectionMode = System.Windows.Forms.SelectionMode.None
    Me.trackList.ShowBorders = True
    Me.trackList.TabIndex = 0
    Me.trackList.TabStop = False
    '
    'introLabel
    '
    Me.introLabel.Bounds = New System.Drawing.Rectangle(7, 18, 100, 13)
    Me.introLabel.Name = "introLabel"
    Me.introLabel.Text = "filter files where the "
    '
    'DuplicatesManagerPanel
    '
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
    Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.Controls.Add(Me.markedSelectAllCheck)
    Me.Controls.Add(Me.selectAllCheck)
    Me.Controls.Add(Me.noExistingDuplicatesLabel)
    Me.Controls.Add(Me.noDuplicatesLabel)
    Me.Controls.Add(Me.optionsPanel)
    Me.Controls.Add(Me.seperatorLine1)
    Me.Controls.Add(Me.unmarkButton)
    Me.Controls.Add(Me.infoLabel3)
    Me.Controls.Add(Me.markedDupesLabel)
    Me.Controls.Add(Me.markedTracksList)
    Me.Controls.Add(Me.trackList)
    Me.Controls.Add(Me.introLabel)
    Me.Name = "DuplicatesManagerPanel"
    Me.Size = New System.Drawing.Size(746, 460)
    Me.optionsPanel.ResumeLayout(False)
    Me.optionsPanel.PerformLayout()
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
End Class
