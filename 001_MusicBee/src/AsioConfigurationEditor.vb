''' <summary>
''' Maps each output channel of one ASIO device to a speaker position and stores the mapping in the
''' player's output settings. The constructor asks Media.Player for the device's channels. It then
''' builds one scrollable row per channel, a name label plus a speaker combo, preset from the saved
''' SpeakerArrangement. Configure opens the device's own setup for the same deviceIndex. Update
''' writes each combo's selected index back as a Media.SpeakerLocation and closes the form.
''' </summary>
Friend NotInheritable Class AsioConfigurationEditor
	Inherits Controls.Form
	
	Private ReadOnly deviceIndex As Integer
	Private ReadOnly speakers As New List(Of Controls.ComboBox)()
	Private ReadOnly mainPanel As New Controls.Panel()
	Private ReadOnly driverLabel As New Controls.Label()
	Private ReadOnly driver As New Controls.TextBoxLabel()
	Private ReadOnly configureButton As New Controls.Button()
	Private ReadOnly deviceChannelLabel As New Controls.Label()
	Private ReadOnly speakerLabel As New Controls.Label()
	Private ReadOnly splitsPanel As New Controls.Panel()
	Private ReadOnly actionButton As New Controls.Button()
	Private ReadOnly closeButton As New Controls.Button()
	''' <summary>
	''' Rows are spaced one pixel less than a combo's height, while each control is rowHeight + 1
	''' tall, so adjacent rows overlap by one pixel and share a border line.
	''' </summary>
	Private ReadOnly rowHeight As Integer = MusicBee.Controls.ComboBox.DefaultHeight - 1
	
	Public Sub New(ByVal deviceIndex As Integer, ByVal name As String)
		
		Me.Text = Localisation.GetTranslation("ASIO.frm.57FC2BE0", "Asio Output Configuration")
		Me.deviceIndex = deviceIndex
		
		Me.driverLabel.Location = New Point(15, 11)
		Me.driverLabel.Name = "driverLabel"
		Me.driverLabel.Text = "driver:"
		
		Me.driver.Bounds = New Rectangle(61, 9, 223, 19)
		Me.driver.Text = name
		Me.splitsPanel.ScrollBars = ScrollBars.Vertical
		Me.splitsPanel.AutoHideScrollBars = True
		
		Me.configureButton.Bounds = New Rectangle(290, 9, 58, 19)
		Me.configureButton.Name = "configureButton"
		Me.configureButton.Padding = New Padding(0)
		Me.configureButton.Font = Fonts.Small
		Me.configureButton.Text = Localisation.GetTranslation("Sys.btn.376F95FE", "Configure")
		
		Me.actionButton.Bounds = New Rectangle(476, 33, 75, 21)
		Me.actionButton.Name = "actionButton"
		Me.actionButton.Padding = New Padding(0)
		Me.actionButton.Text = Localisation.GetTranslation("Main.btn.Update", "Update")
		
		Me.closeButton.DialogResult = DialogResult.Cancel
		Me.closeButton.Bounds = New Rectangle(476, 9, 75, 21)
		Me.closeButton.Text = Localisation.CloseValue
		
		Me.deviceChannelLabel.Name = "deviceChannelLabel"
		Me.deviceChannelLabel.Text = "device channel"
		Me.deviceChannelLabel.Location = New Point(15, 40)
		
		Me.speakerLabel.Name = "speakerLabel"
		Me.speakerLabel.Text = "speaker"
		Me.speakerLabel.Location = New Point(290, 40)
		
		Me.mainPanel.Size = New Size(564, 255)
		Me.mainPanel.Controls.AddRange(New Control() {Me.driver, Me.configureButton, Me.driverLabel, Me.speakerLabel, Me.deviceChannelLabel, Me.splitsPanel, Me.actionButton, Me.closeButton})
		Me.mainPanel.ScaleToFont()
		Me.mainPanel.Location = Me.SetClientSize(Me.mainPanel.Size)
		
		Dim channels As List(Of Media.AsioDeviceChannelInfo) = Media.Player.GetAsioDeviceChannels(deviceIndex)
		
		' The visible area shows eight rows, while AutoScrollHeight covers every channel. E.g.
		' with 12 channels and rowHeight 20, the panel is 161 px tall and scrolls over 241 px.
		Me.splitsPanel.Bounds = New Rectangle(Me.deviceChannelLabel.Left, Me.deviceChannelLabel.Bottom + Display.DpiScaledPx(3), Me.actionButton.Left - Me.driverLabel.Left - Display.DpiScaledPx(15), Me.rowHeight * 8 + 1)
		Me.splitsPanel.AutoScrollHeight = channels.Count * Me.rowHeight + 1
		' Holds two controls per channel. With no channels the upper bound is -1, which makes an
		' empty array.
		Dim channelControls(channels.Count * 2 - 1) As Control
		Dim i As Integer
		For i = 0 To channels.Count - 1
			Dim channel As Media.AsioDeviceChannelInfo = channels(i)
			
			Dim nameLabel As New Controls.Label
			nameLabel.AutoSize = False
			nameLabel.Bounds = New Rectangle(0, i * Me.rowHeight, Me.speakerLabel.Left - Me.deviceChannelLabel.Left - Display.DpiScaledPx(10), Me.rowHeight + 1)
			nameLabel.TextTrimStyle = TextTrimStyle.EndEllipsis
			nameLabel.Text = channel.Name & "  (" & EnumHelper.GetDescription(channel.Format) & ")"
			nameLabel.Initialise()
			
			Dim speaker As New Controls.ComboBox
			' The combo width leaves room for the vertical scroll bar, so it stays clear when the
			' bar appears.
			speaker.Bounds = New Rectangle(Me.speakerLabel.Left - Me.deviceChannelLabel.Left, i * Me.rowHeight, Me.splitsPanel.Right - Me.speakerLabel.Left - Settings.GuiSettings.VerticalScrollBarWidth - Display.DpiScaledPx(3), Me.rowHeight + 1)
			speaker.DropDownStyle = ComboBoxStyle.DropDownList
			speaker.MaxDropDownItems = 9
			' The selected index is cast straight to Media.SpeakerLocation on save and read back
			' with CInt here, so these nine entries must stay in that enum's value order.
			speaker.AddItems(New String() {Localisation.GetTranslation("ASIO.msg.None", "None"), Localisation.GetTranslation("ASIO.msg.LeFr", "Left Front"), Localisation.GetTranslation("ASIO.msg.RiFr", "Right Front"), Localisation.GetTranslation("ASIO.msg.Center", "Center"), Localisation.GetTranslation("ASIO.msg.LFE", "LFE"), Localisation.GetTranslation("ASIO.msg.LeRe", "Left Rear"), Localisation.GetTranslation("ASIO.msg.RiRe", "Right Rear"), Localisation.GetTranslation("ASIO.msg.LeReCe", "Left Rear Center"), Localisation.GetTranslation("ASIO.msg.RiReCe", "Right Rear Center")})
			' Channels beyond the saved arrangement default to index 0, "None".
			If i >= Settings.PlayerSettings.Output.SpeakerArrangement.Length Then
				speaker.SelectedIndex = 0
			Else
				speaker.SelectedIndex = CInt(Settings.PlayerSettings.Output.SpeakerArrangement(i))
			End If
			speaker.Initialise()
			Me.speakers.Add(speaker)
			' Each speaker combo goes in an even slot and its label in the following odd slot.
			channelControls(i * 2) = speaker
			channelControls(i * 2 + 1) = nameLabel
		Next
		Me.splitsPanel.Controls.AddRange(channelControls)
		
		Me.Controls.Add(Me.mainPanel)
		Localisation.SetTranslatedValues("ASIO", Me.Controls)
		' The form starts with DialogResult Cancel; neither button handler changes it.
		Me.DialogResult = DialogResult.Cancel
		Me.AcceptButton = Me.actionButton
		Me.CancelButton = Me.closeButton
		
		SetBoundedLocation(Me, MusicBeeApplication.DefaultWindowLocation, True)
		
		AddHandler Me.configureButton.Click, AddressOf configureButton_Click
		AddHandler Me.actionButton.Click, AddressOf actionButton_Click
		AddHandler Me.closeButton.Click, AddressOf closeButton_Click
	End Sub
	
	
	Private Sub configureButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		Media.Player.ConfigureAsioDevice(Me.deviceIndex)
	End Sub
	
	Private Sub actionButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		' The array is only ever grown. All entries up to the channel count are then rewritten, so
		' replacing a shorter array loses nothing. A longer saved array keeps its extra entries,
		' e.g. with 10 saved and 8 channels, entries 8 and 9 stay as they were.
		If Settings.PlayerSettings.Output.SpeakerArrangement.Length < Me.speakers.Count Then
			Settings.PlayerSettings.Output.SpeakerArrangement = New Media.SpeakerLocation(Me.speakers.Count - 1) {}
		End If
		
		Dim i As Integer
		For i = 0 To Me.speakers.Count - 1
			Settings.PlayerSettings.Output.SpeakerArrangement(i) = CType(Me.speakers(i).SelectedIndex, Media.SpeakerLocation)
		Next
		
		Me.Close()
	End Sub
	
	Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
		Me.Close()
	End Sub
End Class
