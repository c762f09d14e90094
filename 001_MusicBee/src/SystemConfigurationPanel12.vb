' Shows the CD ripping settings as a page of the system configuration dialog. The constructor
' localises and scales this page, then places a CdRipSettingsPanel and adds it.
' UpdateConfiguration saves through that panel, and its EncoderSettingsRequested event is raised
' again with this page as sender.
Imports MusicBee.Controls

Friend NotInheritable Class SystemConfigurationPanel12
	Inherits SettingsPanel

    Public Event EncoderSettingsRequested As EventHandler

	Private ReadOnly parentDialog As SystemConfigurationDialog
	Public Sub New(parent As SystemConfigurationDialog)
		Me.parentDialog = parent

		InitializeComponent()
        Localisation.SetTranslatedValues("Sys", Me.Controls)

        Me.cdRpHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        Me.cdRpHeader.Font = Fonts.Bold

        Me.ScaleToFont()

        ' The design offset (29, 27) is font-scaled so the child keeps its place relative to the
        ' header at any font size.
        cdRipSettings.Location = Display.GetFontScaledLocation(New Point(29, 27))
        cdRipSettings.ScaleToFont()
        cdRipSettings.AlignControls()
		Me.Controls.Add(cdRipSettings)

        AddHandler cdRipSettings.EncoderSettingsRequested, AddressOf cdRipSettings_EncoderSettingsRequested
    End Sub

    Private ReadOnly cdRipSettings As New CdRipSettingsPanel()

    Public Overrides Sub UpdateConfiguration()
        cdRipSettings.Save()
    End Sub

    Private Sub cdRipSettings_EncoderSettingsRequested(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent EncoderSettingsRequested(Me, e)
    End Sub
End Class
