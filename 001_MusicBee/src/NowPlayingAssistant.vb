' Hosts a SearchNavigationPanel in a resizable window, with an auto-close checkbox in a strip
' beneath it, and forwards the MusicBeeParentWindow file and selection queries to that panel. The
' window's bounds are read from the "NPA.Bounds" dialog setting when the window is built. They are
' written back whenever the window moves or its layout size changes, so the next instance reopens
' in the same place. The checkbox state is copied both into the panel's AutoClose and, inverted,
' into the KeepOpen setting. A PanelClosing event from the panel closes the window unless the
' close is tentative and auto-close is off, and an optional callback runs after the form has
' closed.
Imports MusicBee.Controls

Friend NotInheritable Class NowPlayingAssistant
    Inherits MusicBee.Controls.Form
    Implements MusicBeeParentWindow

#Region "INITIALISATION"

    Private ReadOnly mainPanel As SearchNavigationPanel
    Private ReadOnly mouseHandler As New MouseMessageFilter(Me)

    Public Sub New(initialContentType As ContentType, Optional ByVal closeHandler As System.Windows.Forms.MethodInvoker = Nothing)
        MyBase.New(True)
        Me.mainPanel = New SearchNavigationPanel(PanelContainer.NowPlayingAssistant, initialContentType)
        Me.closeHandler = closeHandler

        'initialise the form
        Me.Text = Localisation.GetTranslation("NPA.msg.NoPlAs", "Now Playing Assistant")
        Me.MinimumSize = Display.GetDpiScaledSize(New Size(400, 200))
        Me.ShowIcon = False

        'set up the dialog geometry 
        Dim savedBounds As Drawing.Rectangle = Settings.DialogStateSettings.GetValue(Of Drawing.Rectangle)("NPA.Bounds")
        ' With no stored bounds, the client height is the panel height plus 16 scaled pixels plus
        ' one font height, the same strip that RefitControls reserves for the checkbox. At 100%
        ' scaling with a font height of 15, the client area becomes 436 x 522.
        If savedBounds.IsEmpty Then
            'if there are no suitable saved bounds set default values
            Me.mainPanel.Size = Display.GetDpiScaledSize(New Drawing.Size(436, 491))
            ' SetClientSize sizes the client area, and the point it returns becomes the panel's
            ' location.
            Me.mainPanel.Location = MyBase.SetClientSize(
             New Drawing.Size(Me.mainPanel.Width, Me.mainPanel.Height + Display.DpiScaledPx(16) + Display.DefaultFontHeight))

            savedBounds.Location = MusicBeeApplication.DefaultWindowLocation
        Else
            'if there are suitable saved bounds use their settings
            MyBase.Size = savedBounds.Size
            ' Only the stored size is applied here; the stored location is applied by
            ' SetBoundedLocation below.
            Me.mainPanel.Location = MyBase.ClientRectangle.Location
        End If

        'initialise the main panel
        Me.mainPanel.TabIndex = 0

        'initialise the autoclose
        Me.autoClose.Text = Localisation.GetTranslation("NPA.msg.autoClose", "automatically close this window")
        ' The checkbox shows the inverse of KeepOpen, so a stored KeepOpen of False starts with
        ' auto-close ticked.
        Me.autoClose.Checked = Not Settings.PanelConfiguration.NowPlayingAssistant.KeepOpen
        Me.autoClose.TabIndex = 1
        Me.autoClose.Initialise()

        'add the controls
        Me.Controls.AddRange({Me.autoClose, Me.mainPanel})

        'set the location
        MusicBee.Controls.Form.SetBoundedLocation(Me, savedBounds.Location, True)

        ' This runs once the controls are added and the size is set, so the panel fills the client
        ' area above the checkbox strip.
        Me.RefitControls()
        Me.mainPanel.UpdateConfiguration(False)
        Me.ShowInTaskbar = True

        Me.mainPanel.AutoClose = Me.autoClose.Checked

        AddHandler Me.mainPanel.PanelClosing, AddressOf Me.mainPanel_PanelClosing
        ' The handlers are attached only after Checked was set, so that initial assignment does
        ' not write KeepOpen back to the settings.
        AddHandler Me.autoClose.CheckedChanged, AddressOf Me.autoClose_CheckedChanged
    End Sub

    Private ReadOnly closeHandler As System.Windows.Forms.MethodInvoker
    Protected Overrides Sub OnFormClosed(e As System.Windows.Forms.FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        ' The callback runs after the base close handling has finished.
        If (Me.closeHandler IsNot Nothing) Then Me.closeHandler.Invoke()
    End Sub

#End Region

    Public Function TryGetFiles(mode As FileSelectMode, ByRef parentControl As IMediaFileGrid, ByRef origin As ContentLocation, ByRef files As ItemList(Of Media.MediaFile)) As Boolean Implements MusicBeeParentWindow.TryGetFiles
        Return Me.mainPanel.TryGetFiles(mode, parentControl, origin, files)
    End Function

    Public Function GetSelectedIndices(indexType As SelectedIndexType) As Integer() Implements MusicBeeParentWindow.GetSelectedIndices
        Return Me.mainPanel.GetSelectedIndices(indexType)
    End Function

    Public Sub InvokeCommand(commandId As ApplicationCommand, parameters As Object, Optional ByVal files As ItemList(Of Media.MediaFile) = Nothing) Implements MusicBeeParentWindow.InvokeCommand
    End Sub

    Public Function GetSelectedSourceIndices() As Integer()
        Return mainPanel.GetSelectedSourceIndices()
    End Function

    Protected Overrides Sub OnLocationChanged(e As EventArgs)
        ' This stops the position of a minimized window from overwriting the stored bounds.
        If Me.WindowState = FormWindowState.Minimized Then Exit Sub
        Settings.DialogStateSettings.SetValue("NPA.Bounds", MyBase.Bounds)
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        ' The panel gets its host form only once the form is shown, after construction and layout
        ' are complete.
        Me.mainPanel.CompleteInitialisation(Me)
    End Sub

    Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)

        Dim client As Rectangle = Me.ClientRectangle

        ' This fills the strip below the panel with the theme's input-panel colour. With a client
        ' height of 522 and a panel bottom of 491, the strip is 31 pixels high.
        Settings.CurrentTheme.Colors.InputPanel.Default.FillRectangle(e.Graphics,
            New Rectangle(client.X, Me.mainPanel.Bottom, client.Width, (client.Height - (Me.mainPanel.Bottom - client.Top))))
    End Sub

    Protected Overrides Sub OnLayoutSizeChanged(invalidatedHorizontalArea As Rectangle, invalidatedVerticalArea As Rectangle)
        ' Layout changes made before the handle exists, such as during construction, are neither
        ' refitted nor saved.
        If Not IsHandleCreated Then Exit Sub

        Me.RefitControls()
        Settings.DialogStateSettings.SetValue("NPA.Bounds", MyBase.Bounds)
        Me.Invalidate()
    End Sub

#Region "LAYOUT"

    Private ReadOnly autoClose As MusicBee.Controls.CheckBox = New MusicBee.Controls.CheckBox()

    Private Sub RefitControls()
        Dim client As Rectangle = Me.ClientRectangle
        ' This reserves the checkbox strip; the panel gets the remaining height.
        client.Height -= (Display.DpiScaledPx(16) + Display.DefaultFontHeight)
        Me.mainPanel.Bounds = client

        ' The checkbox sits 10 scaled pixels in from the left and 8 below the panel's bottom edge.
        Me.autoClose.Location = New Drawing.Point(client.X + Display.DpiScaledPx(10), client.Bottom + Display.DpiScaledPx(8))
    End Sub

    Public Overrides ReadOnly Property Focused As Boolean
        Get
            Return Me.mainPanel.Focused
        End Get
    End Property

#End Region

#Region "CONTROL EVENTS"

    Private Sub autoClose_CheckedChanged(sender As System.Object, e As System.EventArgs)
        Me.mainPanel.AutoClose = Me.autoClose.Checked
        Settings.PanelConfiguration.NowPlayingAssistant.KeepOpen = Not Me.autoClose.Checked
    End Sub

    Private Sub mainPanel_PanelClosing(sender As System.Object, tentative As Boolean)
        ' Only a tentative close is ignored, and only while auto-close is unticked.
        If Me.autoClose.Checked OrElse Not tentative Then Me.Close()
    End Sub

#End Region


End Class
