' Configures and arms auto-shutdown. The panel fills its controls from
' Settings.EnvironmentConfiguration.AutoShutdown, writes them back and activates the shutdown
' handler on the action button, and deactivates a running shutdown from the close button. Times
' are stored in milliseconds but shown in whole minutes, converting by 60000 each way. Fade volume
' applies only to the elapsed-minutes trigger, and the trigger handler and the fade check box
' handlers keep the fade fields consistent with that rule. AutoShutdownDialog hosts the panel,
' hands itself in so the panel can set its accept and cancel buttons, and copies the panel's
' closing result into its DialogResult.
#Region "AutoshutdownDialogPanel"
Friend NotInheritable Partial Class AutoShutdownDialogPanel

   Inherits Controls.DesignerPanel

   Public Sub New(ByVal parent As AutoShutdownDialog)
      SuspendLayout()
      InitializeComponent()

      Localisation.SetTranslatedValues("AutoSD", Controls)
      ScaleToFont()

      ' The list index is the mode value plus one, so mode -1 selects the first item.
      ' actionButton_Click subtracts one again, so this item order must follow the ShutdownMode
      ' values.
      autoShutdownMode.AddItems({Localisation.GetTranslation("AutoSD.msg.stpl", "stop playback"), Localisation.GetTranslation("AutoSD.msg.slco", "sleep computer"), Localisation.GetTranslation("AutoSD.msg.tuofco", "turn off computer"), Localisation.GetTranslation("AutoSD.msg.closeMb", "close MusicBee")})
      ' Trigger items are indexed directly by their ShutdownTrigger value, so this order must
      ' match that enum.
      autoShutdownWhen.AddItems({Localisation.GetTranslation("AutoSD.msg.enofpl", "end of playlist"), Localisation.GetTranslation("AutoSD.msg.elmi", "elapsed minutes"), Localisation.GetTranslation("AutoSD.msg.enoftrk", "end of track")})
      autoShutdownWhenLabel.Text = Localisation.GetTranslation("AutoSD.msg.@", "@")
      ' Places the fade check box flush against the left edge of the fade minutes box.
      fadeVolumeEnabled.Left = fadeVolume.Left - fadeVolumeEnabled.Width
      ' When a shutdown is already armed, the button reads Cancel, because clicking it disarms the
      ' shutdown.
      closeButton.Text = If(Settings.EnvironmentConfiguration.AutoShutdown.Activated, Localisation.CancelValue, Localisation.CloseValue)

      ' This handler is attached before SelectedIndex is set below, so setting the index runs it
      ' and sets the visibility of the elapsed-minutes box. The fade state it sets is then
      ' overwritten by the block further down.
      AddHandler autoShutdownWhen.SelectedIndexChanged, AddressOf autoShutdownWhen_SelectedIndexChanged
      AddHandler actionButton.Click, AddressOf actionButton_Click
      AddHandler closeButton.Click, AddressOf closeButton_Click

      autoShutdownMode.SelectedIndex = CInt(Settings.EnvironmentConfiguration.AutoShutdown.ShutdownMode) + 1
      ' Trigger values outside 0 to 2 fall back to the first item, end of playlist.
      If CInt(Settings.EnvironmentConfiguration.AutoShutdown.ShutdownTrigger) < 0 OrElse CInt(Settings.EnvironmentConfiguration.AutoShutdown.ShutdownTrigger) > 2 Then
         autoShutdownWhen.SelectedIndex = 0
      Else
         autoShutdownWhen.SelectedIndex = CInt(Settings.EnvironmentConfiguration.AutoShutdown.ShutdownTrigger)
      End If

      ' Periods under one minute show a default of 15 minutes. Otherwise whole minutes are shown,
      ' so 5,400,000 ms gives 90.
      If Settings.EnvironmentConfiguration.AutoShutdown.ShutdownPeriod.MilliSeconds < 60000 Then
         autoShutdownElapsed.Text = "15"
      Else
         autoShutdownElapsed.Text = (Settings.EnvironmentConfiguration.AutoShutdown.ShutdownPeriod.MilliSeconds \ 60000).ToString
      End If

      AddHandler fadeVolumeEnabled.CheckedChanged, AddressOf fadeVolumeEnabled_CheckedChanged
      AddHandler fadeVolumeEnabled.Click, AddressOf fadeVolumeEnabled_Click
      ' Fade is shown as on only when a fade start above zero is stored and the trigger is elapsed
      ' minutes. A stored 1000 ms, written for a fade of 0 minutes, reads back as 0 through the
      ' integer division.
      If Settings.EnvironmentConfiguration.AutoShutdown.ShutdownFadeStart <= 0 OrElse autoShutdownWhen.SelectedIndex <> ShutdownTrigger.ElapsedDuration Then
         fadeVolumeEnabled.Checked = False
         fadeVolume.Text = ""
      Else
         fadeVolumeEnabled.Checked = True
         fadeVolume.Enabled = True
         fadeVolume.Text = (Settings.EnvironmentConfiguration.AutoShutdown.ShutdownFadeStart.MilliSeconds \ 60000).ToString()
      End If

      ResumeLayout()
      parent.CancelButton = closeButton
      parent.AcceptButton = actionButton
   End Sub

   ''' <summary>
   ''' Shows the minutes box only for elapsed minutes. On that trigger it reloads the fade fields
   ''' from settings; on any other trigger it clears them.
   ''' </summary>
   Private Sub autoShutdownWhen_SelectedIndexChanged(sender As Object, e As EventArgs)
      autoShutdownElapsed.Visible = autoShutdownWhen.SelectedIndex = ShutdownTrigger.ElapsedDuration
      autoShutdownElapsedLabel.Visible = autoShutdownWhen.SelectedIndex = ShutdownTrigger.ElapsedDuration
      If autoShutdownWhen.SelectedIndex = ShutdownTrigger.ElapsedDuration Then
         fadeVolume.Text = (Settings.EnvironmentConfiguration.AutoShutdown.ShutdownFadeStart.MilliSeconds \ 60000).ToString()
         fadeVolumeEnabled.Checked = Settings.EnvironmentConfiguration.AutoShutdown.ShutdownFadeStart > CType(0, TimePoint)
      Else
         fadeVolume.Text = ""
         fadeVolumeEnabled.Checked = False
      End If
   End Sub

   Private Sub fadeVolumeEnabled_CheckedChanged(sender As Object, e As EventArgs)
      fadeVolume.Enabled = fadeVolumeEnabled.Checked
   End Sub

   ''' <summary>
   ''' Refuses a fade tick unless the trigger is elapsed minutes, unticking the box and showing why.
   ''' </summary>
   Private Sub fadeVolumeEnabled_Click(sender As Object, e As EventArgs)
      If autoShutdownWhen.SelectedIndex <> ShutdownTrigger.ElapsedDuration Then
         fadeVolumeEnabled.Checked = False
         MusicBee.Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("AutoSD.msg.Fvisaw", "Fade volume is only available when the @ shutdown trigger is set to ""elapsed minutes"""))
      End If
   End Sub

   Private Sub actionButton_Click(sender As Object, e As EventArgs)

      Settings.EnvironmentConfiguration.AutoShutdown.ShutdownMode = CType(autoShutdownMode.SelectedIndex - 1, ShutdownMode)
      Settings.EnvironmentConfiguration.AutoShutdown.ShutdownTrigger = CType(autoShutdownWhen.SelectedIndex, ShutdownTrigger)
      Dim milliseconds As Int32
      ' Unparsable or negative minutes become 0. For example, "90" becomes 5,400,000 ms.
      If Not Int32.TryParse(autoShutdownElapsed.Text, milliseconds) OrElse milliseconds < 0 Then
         milliseconds = 0
      End If
      milliseconds *= 60000

      Settings.EnvironmentConfiguration.AutoShutdown.ShutdownPeriod = CType(milliseconds, Duration)
      ' Fade is cleared for any trigger other than elapsed minutes.
      If Settings.EnvironmentConfiguration.AutoShutdown.ShutdownTrigger <> ShutdownTrigger.ElapsedDuration Then
         Settings.EnvironmentConfiguration.AutoShutdown.ShutdownFadeStart.MilliSeconds = 0
      Else
         ' An unticked box or bad input turns fade off with 0. An entry of 0 minutes is stored as
         ' 1000 ms, so it stays above zero and still reads as enabled when the panel is reopened.
         If Not fadeVolumeEnabled.Checked OrElse Not Int32.TryParse(fadeVolume.Text, milliseconds) OrElse milliseconds < 0 Then
            milliseconds = 0
         ElseIf milliseconds = 0 Then
            milliseconds = 1000
         Else
            milliseconds *= 60000
         End If
         Settings.EnvironmentConfiguration.AutoShutdown.ShutdownFadeStart.MilliSeconds = milliseconds
      End If

      ' Arms the shutdown only after the new settings are stored, then reports OK to the host
      ' form.
      MusicBeeApplication.AutoShutdownHandler.Activate(True)
      OnPanelClosing(DialogResult.OK)
   End Sub

   Private Sub closeButton_Click(sender As Object, e As EventArgs)
      ' Only an armed shutdown is disarmed; otherwise the button just dismisses the dialog.
      If Settings.EnvironmentConfiguration.AutoShutdown.Activated Then
         MusicBeeApplication.AutoShutdownHandler.Activate(False)
      End If

      OnPanelClosing(DialogResult.Cancel)
   End Sub
End Class
#End Region


#Region "AutoShutdownDialog"
Friend NotInheritable Class AutoShutdownDialog
   Inherits Controls.Form

   Private Shadows ReadOnly mainPanel As AutoShutdownDialogPanel

   Public Sub New()
      ' Passing Me lets the panel register its buttons as this form's accept and cancel buttons.
      mainPanel = New AutoShutdownDialogPanel(Me)

      Text = Localisation.GetTranslation("AutoSD.frm.EF864DCA", "Auto-Shutdown Settings")
      mainPanel.Location = SetClientSize(mainPanel.Size)
      Controls.Add(mainPanel)
      SetBoundedLocation(Me, MusicBeeApplication.DefaultWindowLocation, True)

      AddHandler mainPanel.PanelClosing, AddressOf mainPanel_PanelClosing
   End Sub

   ''' <summary>
   ''' Copies the result the panel reports into the form: OK from its action button or Cancel from
   ''' its close button.
   ''' </summary>
   Private Sub mainPanel_PanelClosing(result As DialogResult, state As Object)
      DialogResult = result
   End Sub
End Class
#End Region
