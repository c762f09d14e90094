' Hosts a duplicates panel in a themed dialog, passes it the media files to show, and closes with
' whatever result the panel reports through its PanelClosing event. Window bounds are saved under
' the "Dup.Bounds" key when the dialog moves or its layout size changes, and restored when it is
' built.
#Region "Imports"

Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Imports MusicBee.Controls

Imports MusicBee.Media


#End Region

Friend NotInheritable Class DuplicatesManagerDialog : Inherits MusicBee.Controls.Form

#Region "Private Fields"

	''' <summary>
	''' Set only at the end of panel setup, so OnLayoutSizeChanged neither moves the panel nor saves
	''' bounds while construction is still sizing the form.
	''' </summary>
	Private isInitialised As Boolean = False


	Private ReadOnly mainPanel As DuplicatesManagerPanel = New DuplicatesManagerPanel(Me)
	Private ReadOnly mouseHandler As MouseMessageFilter = New MouseMessageFilter(Me)

#End Region

#Region "Constructors"

	Public Sub New()
		MyBase.New(True)
		Me.DisableControlsBox()

		Me.Text = Localisation.GetTranslation("Dup.frm.9FC74072", "Duplicates Manager")
		Me.mainPanel.Location = MyBase.SetClientSize(Me.mainPanel.Size)
		MyBase.Controls.Add(Me.mainPanel)
		' The size that fits the panel becomes the minimum, so the dialog cannot shrink below its
		' content.
		MyBase.MinimumSize = MyBase.Size

		Me.isInitialised = True

		Dim savedBounds As Rectangle = Settings.DialogStateSettings.GetValue(Of Rectangle)("Dup.Bounds")
		If Not savedBounds.IsEmpty Then
			MyBase.Bounds = savedBounds
		Else
			MyBase.Location = MusicBeeApplication.DefaultWindowLocation
		End If

		If MyBase.Size = MyBase.MinimumSize Then
			Me.mainPanel.Bounds = Me.DefaultPanelBounds
		End If

		MusicBee.Controls.Form.SetBoundedLocation(Me, MyBase.Location, True)


		AddHandler Me.mainPanel.PanelClosing, AddressOf Me.mainPanel_PanelClosing

		' Cancel stays the result if the window closes without the panel raising PanelClosing.
		MyBase.DialogResult = System.Windows.Forms.DialogResult.Cancel

	End Sub


#End Region

#Region "Public Members"

	Public Sub Load(ByVal files As List(Of MediaFile))
		Me.mainPanel.Load(files)
	End Sub


#End Region

#Region "Protected Members"

	Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
		MyBase.OnPaint(e)
		Settings.CurrentTheme.Colors.InputPanel.[Default].FillRectangle(e.Graphics, MyBase.ClientRectangle)
	End Sub

#End Region

#Region "Private Methods"

	Private Sub mainPanel_PanelClosing(ByVal result As System.Windows.Forms.DialogResult, ByVal state As Object)
		MyBase.DialogResult = result
		MyBase.Close()
	End Sub


	Protected Overrides Sub OnLocationChanged(ByVal e As System.EventArgs)
		MyBase.OnLocationChanged(e)
		' Bounds are not saved before the handle exists or while minimized, so they are not
		' overwritten by construction-time moves or minimized positions.
		If Me.IsHandleCreated AndAlso MyBase.WindowState <> System.Windows.Forms.FormWindowState.Minimized Then
			Settings.DialogStateSettings.SetValue(Of Rectangle)("Dup.Bounds", MyBase.Bounds)
		End If
	End Sub

	Protected Overrides Sub OnLayoutSizeChanged(ByVal invalidatedHorizontalArea As Rectangle, ByVal invalidatedVerticalArea As Rectangle)
		If Me.isInitialised Then

			Me.mainPanel.Bounds = Me.DefaultPanelBounds

			MusicBee.Settings.DialogStateSettings.SetValue(Of Rectangle)("Dup.Bounds", MyBase.Bounds)
			MyBase.Invalidate()
		End If
	End Sub


#End Region


End Class
