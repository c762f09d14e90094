''' <summary>
''' Hosts one content area inside a panel, filling it either with an application control found by
''' panel id or, when the panel id is the special value, with a control built by the plugin that is
''' looked up by path. The constructor attaches any matching control that is already pending. It
''' then subscribes to plugin messages, so controls that later rebind to the same id are swapped in
''' on the UI thread and announced through PanelChanged. Relayout sizes whichever control is present
''' to the panel area minus the sidebar and HeightOffset. Detach unsubscribes, removes the bound
''' control and disposes the plugin control.
''' </summary>
Friend NotInheritable Class PluginHost

  Event PanelChanged As EventHandler

  ''' <summary>
  ''' Subtracted from the panel height in GetPanelBounds, so a change takes effect only on the next
  ''' Relayout or control creation.
  ''' </summary>
  Public HeightOffset As Integer = 0

  Private ReadOnly _panel As TooltipControl
  Private ReadOnly _viewKind As ViewKind
  Private ReadOnly _panelId As Integer
  Private ReadOnly _pluginArgument As String
  Private ReadOnly _errorHandler As ErrorHandler
  Private ReadOnly _defaultSidebarWidth As Integer = 0
  Private _control As Control 'reference to the MB control
  Private _plugin As PluginHost2 = Nothing
  Private _pluginControl As Control = Nothing 'contains the control for plugins

  Public Sub New(ByVal panel As TooltipControl, ByVal viewKind As ViewKind, ByVal panelId As Integer, Optional ByVal pluginArgument As String = Nothing, Optional ByVal errorHandler As ErrorHandler = Nothing, Optional ByVal defaultSidebarWidth As Integer = 200)
    Me._panel = panel
    Me._viewKind = viewKind
    Me._errorHandler = errorHandler
    Me._defaultSidebarWidth = defaultSidebarWidth
    Me._panelId = panelId

    'a MMC control for a MB control
    If Me._panelId = -224432526 Then
      ' For the special id, the content comes from a plugin control created right away; if _plugin
      ' ends up Nothing, MBAControlCreated creates nothing.
      Me._pluginArgument = pluginArgument
      Me._plugin = PluginManager.FindPluginByPath("mb_TheaterModePlugin.dll")
      MBAControlCreated()
    Else
      'an internal MB control
      SyncLock PluginManager._pendingMessages ' look for an existing control
        ' The pending list is locked so it cannot change during the scan. The loop does not stop
        ' at the first match, so if several bindings match, each is added and _control keeps the
        ' last one.
        For index As Integer = 0 To PluginManager._pendingMessages.Count - 1
          Dim binding As ControlBinding = PluginManager._pendingMessages(index)
          If binding.Layout = DisplayArea.Panel AndAlso binding.Context._pathHash = _panelId Then
            'initialize existing control
            Me._control = binding.BoundControl
            ' ScrollHost controls position themselves through TargetBounds and AttachTo rather
            ' than being added to panel.Controls directly.
            If Not TypeOf Me._control Is ScrollHost Then
              'initialize a MB control
              Me._control.Bounds = panel.ClientRectangle
              panel.Controls.Add(Me._control)
            Else
              'initialize a plugin control
              DirectCast(Me._control, ScrollHost).TargetBounds = panel.ClientRectangle
              DirectCast(Me._control, ScrollHost).AttachTo(panel)
            End If
          End If
        Next
      End SyncLock

    End If
    'listen to plugin messages
    PluginManager.AddMessageHandler(AddressOf PanelLayoutChangedHandler)
  End Sub

  Sub AddAttachedHandler(ByVal handler As EventHandler)
    AddHandler PanelChanged, handler
  End Sub
  Sub RemoveAttachedHandler(ByVal handler As EventHandler)
    RemoveHandler PanelChanged, handler
  End Sub

  Public Sub Detach()
    'a MB control is destroyed (eg user switched style)
    PluginManager.RemoveMessageHandler(AddressOf PanelLayoutChangedHandler)
    ' Removal mirrors the two attach paths: plain controls leave panel.Controls, while a
    ' ScrollHost detaches itself.
    If Me._control IsNot Nothing Then
      Dim plugin = TryCast(Me._control, ScrollHost)
      If plugin Is Nothing Then
        Me._panel.Controls.Remove(Me._control)
      Else
        'for plugins
        plugin.DetachFromParent()
      End If
      Me._control = Nothing
    End If
    DisposePlugin() 'cleanup MMC control
  End Sub

  Public Sub DisposePlugin()
    If Me._pluginControl IsNot Nothing Then
      ' Each step has its own Try, so a failure in the plugin's cleanup still lets the control be
      ' disposed, and the field is cleared either way.
      Try
        Me._plugin.DestroyPanelControl()
      Catch
      End Try
      Try
        Me._pluginControl.Dispose()
      Catch
      End Try
      Me._pluginControl = Nothing
    End If

  End Sub

  Private Function GetPanelBounds() As Rectangle
    Dim bounds As Rectangle = Me._panel.ClientRectangle
    ' Example: client area 800x600, Artwork view, sidebar shown, SidebarWidth 0, default 200 and
    ' HeightOffset 30 give 600x570. A stored width of 0 means the default is used.
    If Me._viewKind = ViewKind.Artwork AndAlso Not SettingsHub.NowPlayingSettings.HideRightSidebar Then
      bounds.Width -= If(SettingsHub.NowPlayingSettings.SidebarWidth = 0, Me._defaultSidebarWidth, SettingsHub.NowPlayingSettings.SidebarWidth)
    End If
    bounds.Height -= Me.HeightOffset
    Return bounds
  End Function

  Public Sub Relayout()
    'MMC
    If Me._control IsNot Nothing Then
      ' A bound application control takes precedence; when one is present, the method returns
      ' before the plugin control is touched.
      Dim host = TryCast(Me._control, ScrollHost)
      If host Is Nothing Then
        Me._control.Bounds = GetPanelBounds()
        Me._control.BringToFront()
      Else
        host.TargetBounds = GetPanelBounds()
        host.BringForward()
      End If
      Me._control.Invalidate()
      Return
    End If

    If Me._pluginControl IsNot Nothing Then
      Me._pluginControl.Bounds = GetPanelBounds()
      Me._pluginControl.BringToFront()
    End If
  End Sub

  Private Sub PanelLayoutChangedHandler(ByVal binding As ControlBinding)
    ' Messages may arrive off the UI thread, so control changes are marshalled through InvokeOnUi.
    ' A binding from the special id always replaces _plugin, but the plugin control is rebuilt
    ' only when this host's own id is that special id.
    If binding.Context._pathHash = -224432526 Then
      Me._plugin = binding.Context
      If Me._plugin._pathHash = Me._panelId Then
        Program.InvokeOnUi(New MethodInvoker(AddressOf MBAControlCreated))
      End If
    ElseIf binding.Layout = DisplayArea.Panel AndAlso binding.Context._pathHash = Me._panelId Then
      Program.InvokeOnUi(New MethodInvoker(Sub()
                                             Me._control = binding.BoundControl 'reference to the new MB control
                                             Dim host As ScrollHost = TryCast(Me._control, ScrollHost)
                                             If host Is Nothing Then
                                               'init new MB control
                                               Me._control.Bounds = Me._panel.ClientRectangle
                                               Me._panel.Controls.Add(Me._control)
                                             Else
                                               'init new reloaded MB plugin control
                                               host.TargetBounds = GetPanelBounds()
                                               host.AttachTo(Me._panel)
                                             End If
                                             ' Listeners are notified only after the new control
                                             ' is in place.
                                             RaiseEvent PanelChanged(Me, EventArgs.Empty)
                                           End Sub))
    End If
  End Sub

  Private Sub MBAControlCreated()
    If Me._plugin IsNot Nothing Then
      ' Bounds are taken first. The old control is destroyed through the plugin and disposed
      ' before a replacement is made, so repeated notifications do not stack plugin controls.
      Dim bounds = GetPanelBounds()
      'cleanup existing control
      If Me._pluginControl IsNot Nothing Then
        Try
          Me._plugin.DestroyPanelControl()
        Catch
        End Try
        Try
          Me._pluginControl.Dispose()
        Catch
        End Try
        Me._pluginControl = Nothing
      End If
      Try
        'recreate MMC control
        Me._pluginControl = Me._plugin.CreatePanelControl(bounds, Me._pluginArgument)
        Me._panel.Controls.Add(Me._pluginControl)
        Me._pluginControl.BringToFront()
      Catch ex As Exception
        If Me._errorHandler IsNot Nothing Then
          Me._errorHandler(ex)
        End If
      End Try
    End If
  End Sub

End Class
