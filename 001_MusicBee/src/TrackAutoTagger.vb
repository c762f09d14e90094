Imports MusicBee.Controls
Imports MusicBee.Media

''' <summary>
''' The window of the track auto-tagger: it hosts a TrackAutoTaggerPanel in the given mode and
''' closes when the panel does.
''' </summary>
Friend NotInheritable Class TrackAutoTagger
    Inherits Form

    Private ReadOnly mainPanel As TrackAutoTaggerPanel
    Private ReadOnly mouseHandler As New MouseMessageFilter(Me)

    Public Sub New(ByVal location As Point, ByVal mode As AutoTagMode)
        Me.mainPanel = New TrackAutoTaggerPanel(Me, mode)
        Me.Text = Localisation.GetTranslation("Main.menu.AubyTr", "Auto-Tag by Track")

        Me.mainPanel.Location = SetClientSize(Me.mainPanel.Size)
        Me.Controls.Add(Me.mainPanel)

        SetBoundedLocation(Me, location, True)

        AddHandler Me.mainPanel.PanelClosing, AddressOf mainPanel_PanelClosing
    End Sub

    Public Sub Load(ByVal files As List(Of MediaFile))
        Me.mainPanel.Load(files)
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        ' The panel finishes its setup (buttons, single-file start) once the window is on screen.
        Me.mainPanel.CompleteInitialisation()
    End Sub

    Private Sub mainPanel_PanelClosing(ByVal result As DialogResult, ByVal state As Object)
        Me.DialogResult = result
        Me.Close()
    End Sub

    ''' <summary>
    ''' The panel fills the window, also when its Load grows the window before it is shown.
    ''' </summary>
    Protected Overrides Sub OnLayoutSizeChanged(ByVal invalidatedHorizontalArea As Rectangle, ByVal invalidatedVerticalArea As Rectangle)
        Me.mainPanel.Bounds = DefaultPanelBounds
    End Sub

End Class
