' Builds the settings page for the mini player and the taskbar thumbnail player. The constructor
' styles the designer controls and places an embedded MiniPlayerSettingsPanel under the mini
' player header. On high DPI it pushes the taskbar section down. On Windows 7 or later it loads
' the thumbnail player checkboxes from ThumbPlayer settings and hooks a handler that enforces a
' limit of 7 buttons; on older versions it disables them. UpdateConfiguration forwards to the mini
' player panel and writes the ThumbPlayer settings back, again only on Windows 7 or later.
Imports MusicBee.Controls

Partial Friend NotInheritable Class SystemConfigurationPanel3
    Inherits SettingsPanel

#Region "Delegates And Events"
#Region "Private Delegates And Events"
#End Region

#Region "Public Delegates And Events"
#End Region
#End Region

#Region "Fields"
    ''' <summary>
    ''' The panel is built at field initialisation, before the constructor body runs, so the
    ''' constructor can position it and add it to Controls.
    ''' </summary>
    Private ReadOnly miniPlayerSettings As New MiniPlayerSettingsPanel(Nothing)
    Private ReadOnly parentDialog As SystemConfigurationDialog
#End Region

#Region "Constructor"
    Public Sub New(ByVal parent As SystemConfigurationDialog)
        MyBase.New()
        Me.parentDialog = parent

        ' Layout stays suspended while controls are moved and added, and resumes at the end of the
        ' constructor.
        Me.SuspendLayout()

        Me.InitializeComponent()
        Localisation.SetTranslatedValues("Sys", Me.Controls)
        Me.ScaleToFont()

        Me.layoutMiniPlayerHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        Me.layoutMiniPlayerHeader.Font = Fonts.Bold

        Me.layoutTaskbarPlayerHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        Me.layoutTaskbarPlayerHeader.Font = Fonts.Bold

        ' The panel is indented 20 font-scaled units and starts at the header's bottom edge. It is
        ' not yet in Controls, so the high DPI shift below leaves it in place.
        Me.miniPlayerSettings.Location = New Point(Display.GetFontScaledWidth(20), Me.layoutMiniPlayerHeader.Bottom)
        If Display.IsHighDpi Then
            Dim headerTop As Integer = Me.layoutTaskbarPlayerHeader.Top
            ' DpiScaledPx applies the DPI scale once to the 10-pixel offset.
            Dim offset As Integer = Display.DpiScaledPx(10)
            ' The typed For Each casts every child control to Win32Control. Each control whose Top
            ' is at or below the taskbar header, including the header itself, moves down by the
            ' scaled offset.
            For Each ctrl As Win32Control In Me.Controls
                If ctrl.Top >= headerTop Then ctrl.Top += offset
            Next
        End If
        Me.Controls.Add(Me.miniPlayerSettings)

        ' Before Windows 7 the checkboxes are disabled, keep their designer state and get no
        ' handlers.
        If Settings.EnvironmentSettings.OsVersion < WindowsVersion.Win7 Then
            Me.layoutPlayerShowPreview.Enabled = False
            Me.layoutPlayerShowStopButton.Enabled = False
            Me.layoutPlayerShowRatingButtons.Enabled = False
            Me.layoutPlayerShowLastFmLoveButton.Enabled = False
            Me.layoutPlayerShowShuffleButton.Enabled = False
            Me.layoutPlayerShowVolumeButtons.Enabled = False
            Me.layoutPlayerShowMuteButton.Enabled = False
            Me.layoutPlayerShowArtworkOnly.Enabled = False
        Else
            Me.layoutPlayerShowPreview.Checked = Settings.PanelConfiguration.ThumbPlayer.ShowPlayingTrack
            Me.layoutPlayerShowStopButton.Checked = Settings.PanelConfiguration.ThumbPlayer.ShowStopButton
            Me.layoutPlayerShowRatingButtons.Checked = Settings.PanelConfiguration.ThumbPlayer.ShowRatingButtons
            Me.layoutPlayerShowLastFmLoveButton.Checked = Settings.PanelConfiguration.ThumbPlayer.ShowLastFmLoveButton
            Me.layoutPlayerShowShuffleButton.Checked = Settings.PanelConfiguration.ThumbPlayer.ShowShuffleButton
            Me.layoutPlayerShowVolumeButtons.Checked = Settings.PanelConfiguration.ThumbPlayer.ShowVolumeButtons
            Me.layoutPlayerShowMuteButton.Checked = Settings.PanelConfiguration.ThumbPlayer.ShowMuteButton
            Me.layoutPlayerShowArtworkOnly.Checked = Settings.PanelConfiguration.ThumbPlayer.ShowArtworkOnly
            ' Handlers are attached only after the saved values are loaded, so loading never
            ' triggers the limit check. Preview and artwork-only are not hooked because they add
            ' no buttons.
            AddHandler Me.layoutPlayerShowStopButton.CheckedChanged, AddressOf Me.layoutTaskbarPlayerButton_CheckedChanged
            AddHandler Me.layoutPlayerShowRatingButtons.CheckedChanged, AddressOf Me.layoutTaskbarPlayerButton_CheckedChanged
            AddHandler Me.layoutPlayerShowLastFmLoveButton.CheckedChanged, AddressOf Me.layoutTaskbarPlayerButton_CheckedChanged
            AddHandler Me.layoutPlayerShowShuffleButton.CheckedChanged, AddressOf Me.layoutTaskbarPlayerButton_CheckedChanged
            AddHandler Me.layoutPlayerShowVolumeButtons.CheckedChanged, AddressOf Me.layoutTaskbarPlayerButton_CheckedChanged
            AddHandler Me.layoutPlayerShowMuteButton.CheckedChanged, AddressOf Me.layoutTaskbarPlayerButton_CheckedChanged
        End If

        Me.ResumeLayout()
    End Sub
#End Region

#Region "Methods"
#Region "Private Methods"
    ''' <summary>
    ''' The same OS test as the constructor guards the write-back, so disabled checkboxes never
    ''' overwrite the stored settings.
    ''' </summary>
    Public Overrides Sub UpdateConfiguration()
        Me.miniPlayerSettings.UpdateConfiguration()
        If Settings.EnvironmentSettings.OsVersion >= WindowsVersion.Win7 Then
            ' The custom preview thumbnail is reapplied only when that option actually changes.
            If Me.layoutPlayerShowPreview.Checked <> Settings.PanelConfiguration.ThumbPlayer.ShowPlayingTrack Then
                Settings.PanelConfiguration.ThumbPlayer.ShowPlayingTrack = Me.layoutPlayerShowPreview.Checked
                TaskBar.SetCustomPreviewThumbnail(Settings.PanelConfiguration.ThumbPlayer.ShowPlayingTrack)
            End If
            Settings.PanelConfiguration.ThumbPlayer.ShowStopButton = Me.layoutPlayerShowStopButton.Checked
            Settings.PanelConfiguration.ThumbPlayer.ShowRatingButtons = Me.layoutPlayerShowRatingButtons.Checked
            Settings.PanelConfiguration.ThumbPlayer.ShowLastFmLoveButton = Me.layoutPlayerShowLastFmLoveButton.Checked
            Settings.PanelConfiguration.ThumbPlayer.ShowShuffleButton = Me.layoutPlayerShowShuffleButton.Checked
            Settings.PanelConfiguration.ThumbPlayer.ShowVolumeButtons = Me.layoutPlayerShowVolumeButtons.Checked
            Settings.PanelConfiguration.ThumbPlayer.ShowMuteButton = Me.layoutPlayerShowMuteButton.Checked
            Settings.PanelConfiguration.ThumbPlayer.ShowArtworkOnly = Me.layoutPlayerShowArtworkOnly.Checked
        End If
    End Sub
    '----------------------
    Private Sub layoutTaskbarPlayerButton_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) '3.6t1h
'---------------------------------------------------------------------------------------------
        Dim cbx As CheckBox = DirectCast(sender, CheckBox)
        ' Only checking a box is tested, so unchecking is always allowed.
        If cbx.Checked Then
            ' 3 buttons are always counted; rating and volume add 2 each, the others 1. E.g. stop,
            ' rating and shuffle give 3+1+2+1 = 7, which is allowed; then checking mute gives 8,
            ' so the error is shown and mute is unchecked.
            Dim buttons As Integer = 3
            If Me.layoutPlayerShowStopButton.Checked Then buttons += 1
            If Me.layoutPlayerShowRatingButtons.Checked Then buttons += 2
            If Me.layoutPlayerShowLastFmLoveButton.Checked Then buttons += 1
            If Me.layoutPlayerShowShuffleButton.Checked Then buttons += 1
            If Me.layoutPlayerShowMuteButton.Checked Then buttons += 1
            If Me.layoutPlayerShowVolumeButtons.Checked Then buttons += 2
            If buttons > 7 Then
                ConfirmationDialog.ShowError(Localisation.GetTranslation("Sys.msg.Tttpsamo7b", "The taskbar thumbnail player supports a maximum of 7 buttons which cannot be exceeded."))
                ' Unchecking raises CheckedChanged again, but with Checked False the count is
                ' skipped, so there is no loop.
                cbx.Checked = False
            End If
        End If
    End Sub
#End Region

#Region "Protected Methods"
#End Region
#End Region
End Class
