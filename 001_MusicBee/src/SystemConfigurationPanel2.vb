' Shows the MusicBeePanelSettings control inside a vertically scrolling panel as one page of the
' system configuration dialog. The constructor builds the scroll panel around the settings control
' and subscribes handlers. Once the dialog is shown, the panel scrolls to the settings control's
' own scroll position, clamped to the content. Resizes keep the scroll panel's size and scroll
' range in step with the page and the content. Saving marks the dialog's panel layout as changed
' and then forwards to the settings control.
Imports MusicBee.Controls

Friend NotInheritable Class SystemConfigurationPanel2
Inherits SettingsPanel
	
	#Region "Delegates and Events"
	#Region "Private Delegates and Events"
	#End Region
	
	#Region "Public Delegates and Events"
	#End Region
	
	#End Region
	
	#Region "Fields"
       Private ReadOnly parentDialog As SystemConfigurationDialog
       Private ReadOnly mainPanel As New Panel
       Private ReadOnly musicBeeSettings As MusicBeePanelSettings
	#End Region
	
	#Region "Constructor"
	Public Sub New(ByVal parent As SystemConfigurationDialog, ByVal gotoItemIndex As Integer)
           MyBase.New()

		Me.parentDialog = parent

           ' The settings control must exist before the scroll panel is sized, because its Width
           ' sets the panel's width below.
           Me.musicBeeSettings = New MusicBeePanelSettings(Me.mainPanel, gotoItemIndex)
           ' One wheel notch scrolls the system's line count times the default font height, e.g. 3
           ' lines at 16 px scroll 48 px.
           Me.mainPanel.ScrollMouseWheelIncrement = Display.DefaultFontHeight * Settings.EnvironmentSettings.MouseWheelScrollLines
           Me.mainPanel.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
           ' The height of 150 holds only until OnLayoutSizeChanged sets the panel to this page's
           ' size.
           Me.mainPanel.Size = New Size(Me.musicBeeSettings.Width, 150)
           Me.mainPanel.Initialise()

		Me.mainPanel.Controls.Add(Me.musicBeeSettings)
		Me.Controls.Add(Me.mainPanel)
           Me.Initialise()

           'Subscribe event handlers
           '------------------------
           AddHandler parent.Shown, AddressOf Me.parent_Shown
           ' Scrolling closes any open combo box popup list, and restart requests from the
           ' settings control are passed on through RestartHandler.
           AddHandler Me.musicBeeSettings.RestartNeeded, AddressOf Me.settingsPanel_RestartNeeded
           AddHandler Me.mainPanel.Scroll, AddressOf Me.mainPanel_Scroll
	End Sub
	#End Region
	
	#Region "Methods"
	#Region "Private Methods"
       '-------------------
       Public Overrides Sub UpdateConfiguration()
           ' The flag is set before forwarding, whatever the settings control then changes.
           Me.parentDialog.IsPanelLayoutChanged = True
           Me.musicBeeSettings.UpdateConfiguration()
       End Sub
       '-------------------
       Protected Overrides Sub OnLayoutSizeChanged()
           Me.mainPanel.Size = Me.Size
           ' The scroll range follows the content height, so the whole settings control can be
           ' reached.
           Me.mainPanel.AutoScrollHeight = Me.musicBeeSettings.Height
       End Sub
       '-------------------
       Private Sub parent_Shown(ByVal sender As Object, ByVal e As EventArgs) '3.6ba43
           '-------------------
           Dim position As Integer = Me.musicBeeSettings.VerticalScrollPosition - Display.DpiScaledPx(50)
           ' The target is 50 scaled px above the stored position, clamped to the content. E.g.
           ' position 400 gives 350; with a panel height of 300 and content of 600, 350+300
           ' exceeds 600, so the target becomes 300. If the content is shorter than the panel, the
           ' result turns negative and is reset to 0.
           If position + Me.mainPanel.Height > Me.musicBeeSettings.Height Then position = Me.musicBeeSettings.Height - Me.mainPanel.Height
           If position < 0 Then position = 0
           Me.mainPanel.VerticalScrollPosition = position
       End Sub
       '-------------------
       Private Sub mainPanel_Scroll(ByVal sender As Object, ByVal e As ScrollEventArgs) '3.6ba46
           '-------------------
           ComboBox.ClosePopupListBox()
       End Sub
       '-------------------
       Private Sub settingsPanel_RestartNeeded()
           ' RestartHandler is the dialog's (SettingsPanel.RestartHandler).
           Me.RestartHandler.Invoke()
       End Sub
	#End Region
	
	#Region "Protected Methods"
	#End Region
	#End Region
End Class
