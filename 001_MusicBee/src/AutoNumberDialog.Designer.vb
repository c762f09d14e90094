Imports MusicBee.Controls
Imports MusicBee.Settings

Partial Class AutoNumberDialog
#Region "Designer Code"
	Private ReadOnly mainPanel As New Panel
	Private ReadOnly leadingZerosLabel As New Label
	Private ReadOnly leadingZerosCount As New TextBox
	Private ReadOnly resetTrackOnNewDisc As New CheckBox
	Private ReadOnly fileMoverTooBar As New CustomToolStrip
	Private ReadOnly moveUpButton As New ToolStripButton
	Private ReadOnly moveDownButton As New ToolStripButton
	Private ReadOnly trackList As New ListView
	Private ReadOnly checkColumn, trackInfoColumn, newDiscTrackNoColumn, newTrackCountColumn As New ListView.ColumnHeader
	Private ReadOnly firstTrackNumber As New TextBox
	Private ReadOnly firstTrackNumberCheck As New CheckBox
	Private ReadOnly introLabel As New Label
	Private ReadOnly trackCount As New TextBox
	Private ReadOnly trackCountCheck As New CheckBox
	Private ReadOnly padTrackNumbersCheck As New CheckBox
	Private ReadOnly actionButton As New Button
	Private ReadOnly closeButton As New Button

	Private Sub InitializeComponent()
		Me.SuspendLayout()
		Me.Text = Localisation.GetTranslation("Main.menu.ReTr", "Renumber Tracks")

		' mainPanel
		mainPanel.SuspendLayout()
		mainPanel.Size = New Size(580, 520)
		mainPanel.ShowBorders = True

		' introLabel
		introLabel.Location = New Point(14, 20)
		introLabel.Size = New Size(5, 15)

		' firstTrackNumberCheck
		firstTrackNumberCheck.Checked = True
		firstTrackNumberCheck.Location = New Point(51, 45)
		firstTrackNumberCheck.Name = "firstTrackNumberCheck"
		firstTrackNumberCheck.TabIndex = 1
		firstTrackNumberCheck.Text = "starting at track number:"

		' firstTrackNumber
		firstTrackNumber.EditMask = StandardEditMask.Integer
		DirectCast(firstTrackNumber, Panel).Bounds = New Rectangle(226, 43, 40, 19)
		firstTrackNumber.MaxLength = 5
		firstTrackNumber.Padding = New Padding(5, 2, 2, 2)
		firstTrackNumber.TabIndex = 2
		firstTrackNumber.Text = "1"

		' trackCountCheck
		trackCountCheck.Location = New Point(51, 68)
		trackCountCheck.Name = "trackCountCheck"
		trackCountCheck.TabIndex = 3
		trackCountCheck.Text = "include total track count:"

		' trackCount
		trackCount.EditMask = StandardEditMask.Integer
		DirectCast(trackCount, Panel).Bounds = New Rectangle(226, 66, 40, 19)
		trackCount.MaxLength = 5
		trackCount.Padding = New Padding(5, 2, 2, 2)
		trackCount.TabIndex = 4

		' padTrackNumbersCheck
		padTrackNumbersCheck.Location = New Point(51, 92)
		padTrackNumbersCheck.Name = "padTrackNumbersCheck"
		padTrackNumbersCheck.TabIndex = 5
		padTrackNumbersCheck.Text = "pad numbers to a maximum of:"

		' leadingZerosLabel
		leadingZerosLabel.Location = New Point(274, 92)
		leadingZerosLabel.Name = "leadingZerosLabel"

		' leadingZerosCount
		leadingZerosCount.EditMask = StandardEditMask.Integer
		leadingZerosCount.Enabled = False
		DirectCast(leadingZerosCount, Panel).Bounds = New Rectangle(226, 90, 40, 19)
		leadingZerosCount.MaxLength = 1
		leadingZerosCount.Padding = New Padding(5, 2, 2, 2)
		leadingZerosCount.TabIndex = 6
		leadingZerosCount.Text = TaggingSettings.MetaData.FormatTrackNo.Length.ToString()

		' resetTrackOnNewDisc
		resetTrackOnNewDisc.Location = New Point(51, 116)
		resetTrackOnNewDisc.Name = "resetTrackOnNewDisc"
		resetTrackOnNewDisc.TabIndex = 7
		resetTrackOnNewDisc.Text = "reset the track number and count for each disc"

		' fileMoverTooBar
		DirectCast(fileMoverTooBar, System.Windows.Forms.ToolStrip).Dock = DockStyle.None
		fileMoverTooBar.Items.AddRange(New ToolStripItem() {Me.moveUpButton, Me.moveDownButton})
		fileMoverTooBar.LayoutStyle = ToolStripLayoutStyle.HorizontalStackWithOverflow
		fileMoverTooBar.Bounds = New Rectangle(517, 126, 51, 25)
		fileMoverTooBar.ShowBorders = False
		fileMoverTooBar.GripStyle = ToolStripGripStyle.Hidden
		fileMoverTooBar.Padding = New Padding(0)
		fileMoverTooBar.TabIndex = 8

		' moveUpButton
		moveUpButton.Image = ImageGallery.MoveUpDownNull
		moveUpButton.DisplayStyle = ToolStripItemDisplayStyle.Image
		moveUpButton.Enabled = False
		moveUpButton.Margin = New Padding(1)
		moveUpButton.Size = New System.Drawing.Size(23, 22)

		' moveDownButton
		moveDownButton.Image = ImageGallery.MoveUpDownNull
		moveDownButton.DisplayStyle = ToolStripItemDisplayStyle.Image
		moveDownButton.Enabled = False
		moveDownButton.Margin = New Padding(1)
		moveDownButton.Size = New System.Drawing.Size(23, 22)

		' checkColumn
		checkColumn.Text = ""
		checkColumn.Width = 21
		checkColumn.MinimumWidth = 21
		checkColumn.MaximumWidth = 21

		' trackInfoColumn
		trackInfoColumn.Tag = "trackInfoColumn"
		trackInfoColumn.Text = "original track details"
		trackInfoColumn.Width = 345

		' newDiscTrackNoColumn
		newDiscTrackNoColumn.Tag = "newDiscTrackNoColumn"
		newDiscTrackNoColumn.Text = "new disc-track#"
		newDiscTrackNoColumn.Width = 90

		' newTrackCountColumn
		newTrackCountColumn.Tag = "newTrackCountColumn"
		newTrackCountColumn.Text = "track count"
		newTrackCountColumn.Width = 70

		' trackList
		trackList.Columns = New ListView.ColumnHeader() {checkColumn, trackInfoColumn, newDiscTrackNoColumn, newTrackCountColumn}
		trackList.AllowColumnReorder = False
		trackList.AllowColumnSorting = False
		trackList.AllowDrop = True
		trackList.CheckBoxes = True
		trackList.Bounds = New Rectangle(14, 154, 550, 291)
		trackList.TabStop = False

		' actionButton
		actionButton.Bounds = New Rectangle(415, 484, 70, 21)
		actionButton.Name = "actionButton"
		actionButton.Text = "OK"

		' closeButton
		closeButton.DialogResult = DialogResult.Cancel
		closeButton.Bounds = New Rectangle(495, 484, 70, 21)
		closeButton.Text = Localisation.CancelValue

		' mainPanel
		mainPanel.Controls.AddRange(New Control() {leadingZerosLabel, leadingZerosCount, resetTrackOnNewDisc, fileMoverTooBar, trackList, firstTrackNumber, firstTrackNumberCheck, introLabel, trackCount, trackCountCheck, padTrackNumbersCheck, actionButton, closeButton})
		mainPanel.ScaleToFont()
		mainPanel.Location = SetClientSize(mainPanel.Size)
		Me.Controls.Add(mainPanel)
		Localisation.SetTranslatedValues("aNum", Me.Controls)

		' post-layout actions
		trackList.FitHeight(16)
		mainPanel.ResumeLayout()

		DialogResult = DialogResult.Cancel
		AcceptButton = actionButton
		CancelButton = closeButton
		Form.SetBoundedLocation(Me, MusicBeeApplication.DefaultWindowLocation, True)
		Me.ResumeLayout()
	End Sub
#End Region
End Class
