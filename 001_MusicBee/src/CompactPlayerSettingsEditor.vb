' Hosts a CompactPlayerSettingsPanel in a form whose client area is sized to the panel. The window
' reopens where it was last left, stored under "CPL.Bounds", and closes with whatever result the
' panel passes when it raises PanelClosing.
Imports MusicBee.Controls
Imports MusicBee.Settings

''' <summary>
''' Provides support for editing the user configurable settings in the compact player designer
''' </summary>
Friend NotInheritable Class CompactPlayerSettingsEditor
    Inherits Form

#Region "Private Fields"
    Private ReadOnly mainPanel As CompactPlayerSettingsPanel
#End Region

#Region "Construction/Destruction"
    Public Sub New(pt As Point, rightSidebarWidth As Integer)
        Text = Localisation.GetTranslation("CPL.frm.14E80D0A", "Compact Player Layout")

        Me.mainPanel = New CompactPlayerSettingsPanel(Me, rightSidebarWidth)
        mainPanel.Location = SetClientSize(mainPanel.Size)
        Controls.Add(mainPanel)

        Dim lastLocation As Rectangle = DialogStateSettings.GetValue(Of Rectangle)("CPL.Bounds")

        ' When no position has been saved yet, the window opens 20 by 30 scaled pixels down and
        ' right of the given point.
        SetBoundedLocation(Me, If(lastLocation.IsEmpty, New Point(pt.X + Display.DpiScaledPx(20), pt.Y + Display.DpiScaledPx(30)), lastLocation.Location), True)

        AddHandler mainPanel.PanelClosing, AddressOf mainPanel_PanelClosing

        ' Cancel is the default, so any close that does not come through PanelClosing reports
        ' Cancel.
        DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub
#End Region

#Region "Private Methods"
    Private Sub mainPanel_PanelClosing(result As DialogResult, state As Object)
        DialogResult = result
        Close()
    End Sub
#End Region

#Region "Event Handlers"
    Protected Overrides Sub OnLocationChanged(e As EventArgs)
        If IsHandleCreated Then DialogStateSettings.SetValue(Of Rectangle)("CPL.Bounds", Bounds)
        MyBase.OnLocationChanged(e)
    End Sub
#End Region
End Class
