''' <summary>
''' Attaches a plugin's panel to the now-playing area of a parent control and keeps it sized there.
''' In theatre mode the theatre plugin creates the panel; otherwise the panel is a
''' PluginManager.PluginPanels entry docked to NowPlaying whose plugin id matches. The constructor
''' attaches any panel that already exists. It also subscribes to PluginPanelStartupCompleted, so a
''' panel whose plugin finishes starting later is attached then. RefitControls sizes the panel to
''' PanelBounds. Dispose is the only place that unsubscribes the handler and detaches the panels.
''' </summary>
Class NowPlayingPluginRenderer
    Public Event PluginActivated As EventHandler
    ''' <summary>
    ''' Subtracted from the panel height in PanelBounds; a change shows only at the next
    ''' RefitControls or theatre panel load.
    ''' </summary>
    Public BottomMargin As Integer = 0
    Private ReadOnly parent As Win32Control
    Private ReadOnly containerId As PanelContainer
    Private ReadOnly activePluginId As Integer
    Private ReadOnly theatreSkin As String
    Private ReadOnly errorHandler As PluginLoadErrorHandler
    ''' <summary>
    ''' Fallback width, used only when the configured right sidebar width is 0.
    ''' </summary>
    Private ReadOnly rightSidebarWidth As Integer = 0

    Private pluginPanel As Control
    Private theatreModePlugin As Plugin = Nothing
    Private theatreModePanel As Control = Nothing

    Public Sub New(parent As Win32Control, containerId As PanelContainer, pluginId As Integer, Optional theatreSkin As String = Nothing, Optional errorHandler As PluginLoadErrorHandler = Nothing, Optional rightSidebarWidth As Integer = 200)
        Me.parent = parent
        Me.containerId = containerId
        Me.errorHandler = errorHandler
        Me.rightSidebarWidth = rightSidebarWidth
        activePluginId = pluginId
        ' If theatreModePlugin comes back Nothing, LoadTheatreModePanel returns without a panel,
        ' and the startup-completed handler can load it later.
        If activePluginId = PluginManager.TheatreModePluginId Then
            Me.theatreSkin = theatreSkin
            theatreModePlugin = PluginManager.GetPlugin("mb_TheaterModePlugin.dll")
            LoadTheatreModePanel()
        Else
            ' The panel list is shared, so the scan runs under its lock.
            SyncLock PluginManager.PluginPanels
                Dim panelDetails As PluginPanelInfo
                For i As Integer = 0 To PluginManager.PluginPanels.Count - 1
                    panelDetails = PluginManager.PluginPanels(i)
                    ' Every matching entry is attached, so if several match, pluginPanel ends up
                    ' holding the last one. Here the size is the full client rectangle; sidebar
                    ' and margin are applied only by RefitControls.
                    If panelDetails.Dock = PluginPanelDock.NowPlaying AndAlso panelDetails.Plugin.Id = activePluginId Then
                        pluginPanel = panelDetails.Panel
                        If TypeOf pluginPanel Is MusicBee.Controls.Panel Then
                            DirectCast(pluginPanel, MusicBee.Controls.Panel).Bounds = parent.ClientRectangle
                            DirectCast(pluginPanel, MusicBee.Controls.Panel).AddControl(parent)
                        Else
                            pluginPanel.Bounds = parent.ClientRectangle
                            parent.Controls.Add(pluginPanel)
                        End If
                    End If
                Next
            End SyncLock
        End If
        ' Subscribed in both branches, so Dispose must run to release this instance from
        ' PluginManager.
        AddHandler PluginManager.PluginPanelStartupCompleted, AddressOf PluginManager_PluginStartupCompleted
    End Sub

    Public Sub Dispose()
        RemoveHandler PluginManager.PluginPanelStartupCompleted, AddressOf PluginManager_PluginStartupCompleted
        If pluginPanel IsNot Nothing Then
            If TypeOf pluginPanel Is MusicBee.Controls.Panel Then
                DirectCast(pluginPanel, MusicBee.Controls.Panel).RemoveControlFromParent()
            Else
                parent.Controls.Remove(pluginPanel)
            End If
            pluginPanel = Nothing
        End If
        DisposeTheatreModePanel()
    End Sub

    Public Sub DisposeTheatreModePanel()
        If theatreModePanel IsNot Nothing Then
            Try
                ' Exceptions from closing or disposing are swallowed, and the reference is cleared
                ' regardless.
                theatreModePlugin.ClosePanel()
                theatreModePanel.Dispose()
            Catch ex As Exception
                'dont care if plugin even does anything as long as clientwindow accepts theatre mode is closed
            End Try
            theatreModePanel = Nothing
        End If
    End Sub

    Private ReadOnly Property PanelBounds As Rectangle
        Get
            Dim bounds As Rectangle = parent.ClientRectangle
            ' Example: main application container, sidebar shown, configured width 0, fallback
            ' 200, client 1000x600 and BottomMargin 40 give a 800x560 panel.
            If containerId = PanelContainer.MainApplication AndAlso Not MusicBee.Settings.PanelConfiguration.NowPlayingPanel.HideRightSidebar Then
                bounds.Width -= If(MusicBee.Settings.PanelConfiguration.NowPlayingPanel.RightSidebarWidth = 0, rightSidebarWidth, MusicBee.Settings.PanelConfiguration.NowPlayingPanel.RightSidebarWidth)
            End If
            bounds.Height -= BottomMargin
            Return bounds
        End Get
    End Property

    Public Sub RefitControls()
        If pluginPanel IsNot Nothing Then
            ' MusicBee panels are sized and raised through their own members; any other control is
            ' handled as a plain WinForms control.
            If TypeOf pluginPanel Is MusicBee.Controls.Panel Then
                DirectCast(pluginPanel, MusicBee.Controls.Panel).Bounds = PanelBounds
                DirectCast(pluginPanel, MusicBee.Controls.Panel).BringToFront()
            Else
                pluginPanel.Bounds = PanelBounds
                pluginPanel.BringToFront()
            End If
            pluginPanel.Invalidate()
        ElseIf theatreModePanel IsNot Nothing Then
            theatreModePanel.Bounds = PanelBounds
            theatreModePanel.BringToFront()
        End If
    End Sub

    Private Sub PluginManager_PluginStartupCompleted(pluginPanelInfo As PluginPanelInfo)
        ' The theatre plugin is recorded whenever it reports, but its panel loads only when this
        ' renderer was created for theatre mode.
        If pluginPanelInfo.Plugin.Id = PluginManager.TheatreModePluginId Then
            theatreModePlugin = pluginPanelInfo.Plugin
            If theatreModePlugin.Id = activePluginId Then
                ' Panel creation is passed through MusicBeeApplication.Invoke instead of running
                ' directly in the event handler.
                MusicBeeApplication.Invoke(AddressOf LoadTheatreModePanel)
            End If
        ElseIf pluginPanelInfo.Dock = PluginPanelDock.NowPlaying AndAlso pluginPanelInfo.Plugin.Id = activePluginId Then
            MusicBeeApplication.Invoke(Sub()
                                           ' PluginActivated is raised only after the panel is in
                                           ' the parent, so subscribers can refit it right away.
                                           pluginPanel = pluginPanelInfo.Panel
                                           If TypeOf pluginPanel Is MusicBee.Controls.Panel Then
                                               DirectCast(pluginPanel, MusicBee.Controls.Panel).Bounds = PanelBounds
                                               DirectCast(pluginPanel, MusicBee.Controls.Panel).AddControl(parent)
                                           Else
                                               pluginPanel.Bounds = parent.ClientRectangle
                                               parent.Controls.Add(pluginPanel)
                                           End If
                                           RaiseEvent PluginActivated(Me, EventArgs.Empty)
                                       End Sub)
        End If
    End Sub

    Private Sub LoadTheatreModePanel()
        If theatreModePlugin Is Nothing Then Exit Sub
        ' The bounds are read before the old panel is torn down, so the new panel takes the same
        ' area.
        Dim newPanelBounds As Rectangle = Me.PanelBounds
        ' A repeat load replaces the current theatre panel; close and dispose errors are ignored.
        If theatreModePanel IsNot Nothing Then
            Try
                theatreModePlugin.ClosePanel()
                theatreModePanel.Dispose()
            Catch ex As Exception
                'dont care if plugin even does anything as long as clientwindow accepts theatre mode is closed
            End Try
        End If
        ' If creating or adding the panel throws, the exception goes to errorHandler when one was
        ' given; otherwise it is dropped.
        Try
            theatreModePanel = theatreModePlugin.CreatePanel(newPanelBounds, theatreSkin)
            parent.Controls.Add(theatreModePanel)
            theatreModePanel.BringToFront()
        Catch ex As Exception
            If errorHandler IsNot Nothing Then errorHandler.Invoke(ex)
        End Try
    End Sub


End Class

''' <summary>
''' Holds layout options for a now-playing panel: header, layout, track detail fields, right sidebar
''' and player display settings.
''' </summary>
Class NowPlayingPanelSettings

    Public HasHeader As Boolean

    Public Layout As MusicBee.Settings.NowPlayingPanelLayout
    Public TrackDetailFields() As MusicBee.Media.Field
    Public RightSidebarWidth As Integer
    Public RightSidebarHidden As Boolean

    Public PlayerProgressBar As ProgressBarType
    Public PlayerShowRatings As Boolean
    Public PlayerOverlayOnPicture As Boolean

    ''' <summary>
    ''' Gives 0 when the sidebar is hidden, so callers can subtract it without checking
    ''' RightSidebarHidden.
    ''' </summary>
    Public ReadOnly Property EffectiveRightSidebarWidth As Integer
        Get
            Return If(RightSidebarHidden, 0, RightSidebarWidth)
        End Get
    End Property

End Class
