' Shows a small player window that floats or docks as an app bar at a screen's top or bottom edge,
' while the nested MiniPlayerPanel draws artwork, text, buttons and sliders and handles the mouse.
' Both read SettingsHub.MiniPlayerSettings: the form sizes, places and registers the window, and
' the panel lays out and paints. The panel follows playback through events it subscribes to in its
' constructor and removes in Dispose. Changes that cannot be applied in place raise DockChange. A
' message filter added on show expands the panel's controls on hover, and a timer collapses them
' later.
Imports System.ComponentModel
Imports System.Drawing.Imaging

<System.Security.SuppressUnmanagedCodeSecurity()>
Partial Friend NotInheritable Class MiniPlayerForm
    Implements IQueryHandler, IMessageFilter

    ''' <summary>
    ''' Raised by SetDockStyleCore and NotifyDockChange after a setting has been stored that this
    ''' form only applies at construction or handle creation, such as dock side, layout kind, large
    ''' artwork or topmost. Handlers get no arguments and must read the new values from
    ''' SettingsHub.MiniPlayerSettings.
    ''' </summary>
    Public Event DockChange As DockChangeHandler

    ''' <summary>
    ''' Win32 message and system command codes examined by WndProc and PreFilterMessage. The SC_
    ''' values are compared only after the command word has been masked with &amp;HFFF0.
    ''' </summary>
    Private Const WM_WINDOWPOSCHANGING As Integer = &H46
    Private Const WM_SYSCOMMAND As Integer = &H112
    Private Const WM_MOUSEMOVE As Integer = &H200
    Private Const WM_MOUSELEAVE As Integer = &H2A3
    Private Const WM_APPCOMMAND As Integer = &H319
    Private Const SC_MOVE As Integer = &HF010
    Private Const SC_MAXIMIZE As Integer = &HF030
    Private Const SC_CLOSE As Integer = &HF060

    ''' <summary>
    ''' Desktop Window Manager entry points, called from OnLoad only for a floating mini player
    ''' while composition is on. Their HRESULT results are ignored.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("dwmapi.dll", EntryPoint:="DwmExtendFrameIntoClientArea")>
    Private Shared Function DwmExtendFrameIntoClientArea(hwnd As IntPtr, ByRef margins As FileServices.DwmMargins) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("dwmapi.dll", EntryPoint:="DwmSetWindowAttribute")>
    Private Shared Function DwmSetWindowAttribute(hwnd As IntPtr, attr As Integer, ByRef attrValue As Integer, attrSize As Integer) As Integer
    End Function

#Region " Fields "

    ''' <summary>
    ''' The panel that does all drawing and input handling. The form reads its public _dockedHeight,
    ''' _artworkSize and _isCursorInside fields directly.
    ''' </summary>
    Private ReadOnly layoutControl As MiniPlayerPanel
    ''' <summary>
    ''' Fixed at construction. allowDocking gates all of OnLocationChanged. allowWideLayout picks
    ''' the minimum size formula and the border colour. isMiniPlayer selects the DWM frame, freezes
    ''' the minimum size at the current size and turns off key binding handling in PreFilterMessage.
    ''' </summary>
    Private ReadOnly allowDocking As Boolean
    Private ReadOnly allowWideLayout As Boolean
    Private ReadOnly isMiniPlayer As Boolean
    Private desiredSize As System.Drawing.Size
    ''' <summary>
    ''' Floating bounds, written by OnLocationChanged and persisted as "Mini.Bounds". ApplyDockState
    ''' restores them when the window leaves a docked state.
    ''' </summary>
    Private standaloneBounds As Rectangle
    ''' <summary>
    ''' Dock style in effect at the previous ApplyDockState call. It is compared against the setting
    ''' to detect a switch from docked back to floating.
    ''' </summary>
    Private currentDock As DockStyle
    ''' <summary>
    ''' Working area of the screen the window was last on while floating. Docked bounds and snapped
    ''' positions are computed from it.
    ''' </summary>
    Private dockReferenceRectangle As Rectangle
    ''' <summary>
    ''' Nonzero once RegisterAppBar has registered the window as an app bar. CleanupDocking and
    ''' SetDockStyleCore reset it to zero.
    ''' </summary>
    Private abDocked As UInteger
    Private themeOverlayTarget As OverlayForm
    Private nowPlayingPanel As NowPlayingPanel
    ''' <summary>
    ''' Height of the now playing panel and the side it is attached to. When it sits on top,
    ''' OnLocationChanged adds finderHeight + 1 to the stored Y so that the saved bounds describe
    ''' the player alone.
    ''' </summary>
    Private finderHeight As Integer
    Private finderDockPosition As AnchorStyles
    ''' <summary>
    ''' Restarted on every mouse move or leave that PreFilterMessage sees, so its Tick fires only
    ''' after the mouse has been still or gone for one full interval.
    ''' </summary>
    Private ReadOnly releaseTimer As System.Windows.Forms.Timer

#End Region

    ''' <summary>
    ''' Undoes the app bar registration made in OnLoad before the application closes. The flag is
    ''' cleared before the call, so a second call does nothing.
    ''' </summary>
    Private Sub CleanupDocking()
        If abDocked <> 0UI Then
            abDocked = 0UI
            FileServices.SetAppBarDock(Me, DockStyle.None, 0)
        End If
    End Sub

    ''' <summary>
    ''' Windows reads CreateParams only when the handle is created, so the dock and topmost settings
    ''' consulted here affect only a newly created window. The class style bit is added only when
    ''' the window floats and is not the composited mini player, which is exactly the case where
    ''' OnLoad extends the DWM frame. The extended style bit is added when the window is docked or
    ''' topmost.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim params As CreateParams = MyBase.CreateParams
            params.Style = params.Style Or &H20000
            If SettingsHub.MiniPlayerSettings.Dock = DockStyle.None Then
                If Not Me.isMiniPlayer OrElse Not AppEnvironment.IsCompositionEnabled Then
                    params.ClassStyle = params.ClassStyle Or &H20000
                End If
            End If
            If SettingsHub.MiniPlayerSettings.Dock <> DockStyle.None OrElse SettingsHub.MiniPlayerSettings.TopMost Then
                params.ExStyle = params.ExStyle Or &H80
            End If
            Return params
        End Get
    End Property

    ''' <summary>
    ''' ApplyDockState runs first, so the bounds are set before any app bar registration. A top or
    ''' bottom dock registers an app bar at the panel's docked height and returns early. The DWM
    ''' frame extension below therefore applies only to a floating mini player with composition on;
    ''' its one-pixel margins reach into the client area on every side.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ApplyDockState()
        Dim dock As DockStyle = SettingsHub.MiniPlayerSettings.Dock
        If dock = DockStyle.Top OrElse dock = DockStyle.Bottom Then
            Me.abDocked = FileServices.RegisterAppBar(Me)
            FileServices.SetAppBarDock(Me, SettingsHub.MiniPlayerSettings.Dock, Me.layoutControl._dockedHeight)
            Return
        End If
        If AppEnvironment.IsCompositionEnabled AndAlso Me.isMiniPlayer Then
            Dim handle As IntPtr = Me.Handle
            Dim attribute As Integer = 2
            Dim value As Integer = 2
            DwmSetWindowAttribute(handle, attribute, value, 4)
            Dim frameHandle As IntPtr = Me.Handle
            Dim margins As New FileServices.DwmMargins(1, 1, 1, 1)
            DwmExtendFrameIntoClientArea(frameHandle, margins)
        End If
    End Sub

#Region " Public Methods "

    ''' <summary>
    ''' Brings the window in line with the current settings. The panel is updated first because
    ''' GetMinimumSize reads its _dockedHeight and _artworkSize. Bounds change only when the window
    ''' is docked, or when it switches from docked to floating and standaloneBounds is restored; a
    ''' call that leaves the window floating keeps its position.
    ''' </summary>
    Public Sub ApplyDockState()

        Me.layoutControl.ApplyState(False)

        Dim dock As DockStyle = SettingsHub.MiniPlayerSettings.Dock
        If dock = DockStyle.Top OrElse dock = DockStyle.Bottom Then
            Me.Bounds = Me.GetDockBounds(SettingsHub.MiniPlayerSettings.Dock)
        ElseIf currentDock <> DockStyle.None Then
            Me.Bounds = Me.standaloneBounds
        End If

        ' The setting stores transparency, so it is inverted. A stored 0.2 gives Opacity 0.8, and
        ' a stored 0 gives a fully opaque window.
        Me.Opacity = 1 - SettingsHub.MiniPlayerSettings.Opacity
        Me.ShowInTaskbar = Not SettingsHub.MiniPlayerSettings.HideTaskbar

        ' Recorded only after the bounds logic above, which needs the previous value to compare
        ' against the setting.
        currentDock = SettingsHub.MiniPlayerSettings.Dock
        Me.UpdateLayout(Me.GetMinimumSize())

    End Sub

#End Region

#Region " IQueryHandler Members "

    ''' <summary>
    ''' Answers the application's query for the tracks a command should act on when this window is
    ''' active. Without a now playing panel it returns False and leaves the ByRef arguments as the
    ''' caller passed them. Otherwise source and key point at the now playing list, and tracks is
    ''' chosen by type, falling back to the visible tracks. True means at least one track was found.
    ''' </summary>
    Public Function TryGetCurrentlyPlaying(type As ContentType, ByRef source As IGridSource, ByRef key As ViewKey, ByRef tracks As IndexedList(Of MediaFile)) As Boolean Implements IQueryHandler.TryGetCurrentlyPlaying

        Dim result As Boolean

        If Me.nowPlayingPanel Is Nothing Then
            result = False
        Else
            source = Me.nowPlayingPanel
            key = New ViewKey(PlaylistKind.NowPlaying)
            Select Case type
                Case ContentType.Selection
                    tracks = Me.nowPlayingPanel.GetSelectedTracks()
                Case ContentType.PlayNowSelection
                    tracks = Me.nowPlayingPanel.GetTracksForAction(QueueAction.PlayNow)
                Case ContentType.Collection
                    tracks = Me.nowPlayingPanel.GetTrackCollection()
                Case Else
                    tracks = Me.nowPlayingPanel.GetVisibleTracks()
            End Select
            result = tracks IsNot Nothing AndAlso tracks.Count > 0
        End If

        Return result

    End Function

    ''' <summary>
    ''' Delegates to the now playing panel. Nothing tells the caller that there is no list to insert
    ''' into.
    ''' </summary>
    Public Function GetInsertPositions(mode As InsertMode) As Integer() Implements IQueryHandler.GetInsertPositions
        Dim positions As Integer()
        If Me.nowPlayingPanel Is Nothing Then
            positions = Nothing
        Else
            positions = Me.nowPlayingPanel.GetInsertPositions(mode)
        End If
        Return positions
    End Function

    ''' <summary>
    ''' Acts on two commands and ignores all others. The track finder command first creates the now
    ''' playing panel if needed, so the toggle after the If relies on ShowNowPlayingPanel(True)
    ''' having assigned nowPlayingPanel. The upcoming tracks toggle flips and stores the setting
    ''' only while the panel exists.
    ''' </summary>
    Public Sub ExecuteCommand(command As MusicBee.ApplicationCommand, parameter As Object, Optional tracks As IndexedList(Of MediaFile) = Nothing) Implements IQueryHandler.ExecuteCommand

        If command = MusicBee.ApplicationCommand.ViewNowPlayingTrackFinder Then
            If Me.nowPlayingPanel Is Nothing Then
                Me.ShowNowPlayingPanel(True)
            End If
            Me.nowPlayingPanel.SetOverlayOpen(Not Me.nowPlayingPanel.IsOverlayOpen())
            Return
        End If
        If command = MusicBee.ApplicationCommand.ViewToggleShowUpcomingTracks AndAlso Me.nowPlayingPanel IsNot Nothing Then
            SettingsHub.MiniPlayerSettings.ShowUpcomingTracks = Not SettingsHub.MiniPlayerSettings.ShowUpcomingTracks
            Me.nowPlayingPanel.SetShowUpcoming(SettingsHub.MiniPlayerSettings.ShowUpcomingTracks)
        End If

    End Sub

    ''' <summary>
    ''' The panel redraws only when the list is Nothing or contains the playing track.
    ''' </summary>
    Public Sub UpdateTrackList(tracks As IList(Of MediaFile))
        Me.layoutControl.SetTrackItems(tracks)
    End Sub

#End Region

#Region " Control Layout "

    ''' <summary>
    ''' Switches the dock side. The app bar is released while the old setting is still stored,
    ''' because the check reads the previous dock value. Then abDocked is cleared, the new side is
    ''' stored and DockChange is raised. Nothing here moves or reregisters the window; that is left
    ''' to the event's handlers.
    ''' </summary>
    Private Sub SetDockStyleCore(requestedStyle As DockStyle)

        If SettingsHub.MiniPlayerSettings.Dock <> DockStyle.None Then
            FileServices.SetAppBarDock(Me, DockStyle.None, Me.layoutControl._dockedHeight)
        End If

        Me.abDocked = 0UI

        SettingsHub.MiniPlayerSettings.Dock = requestedStyle

        RaiseEvent DockChange()

    End Sub

    ''' <summary>
    ''' When docking is allowed, a docked window is snapped back to its edge whenever it moves.
    ''' Setting Location re-enters this method, but the positions then match, so the recursion stops
    ''' after one pass. A floating, non-minimised window instead records its screen's working area
    ''' and its own location, shifted past a top-mounted now playing panel, and persists the result.
    ''' </summary>
    Protected Overrides Sub OnLocationChanged(e As EventArgs)

        If Me.allowDocking Then

            Select Case SettingsHub.MiniPlayerSettings.Dock
                Case DockStyle.Top
                    Dim xy As Point = New Point(Me.dockReferenceRectangle.Left, Me.dockReferenceRectangle.Top)
                    If Me.Location <> xy Then
                        Me.Location = xy
                    End If
                    Return
                Case DockStyle.Bottom
                    ' A bottom dock puts the top edge one docked height above the working area
                    ' bottom. A bottom of 1040 and a docked height of 40 place the window at Y
                    ' 1000.
                    Dim xy2 As Point = New Point(Me.dockReferenceRectangle.Left, Me.dockReferenceRectangle.Bottom - Me.layoutControl._dockedHeight)
                    If Me.Location <> xy2 Then
                        Me.Location = xy2
                    End If
                    Return
            End Select

            ' A minimised window's reported location does not describe where the floating window
            ' belongs, so it is not recorded.
            If Me.WindowState <> FormWindowState.Minimized Then
                If Me.themeOverlayTarget IsNot Nothing Then
                    Me.ShowNowPlayingPanel(False)
                End If
                ' Screen.GetWorkingArea picks the screen holding most of the window, so a later
                ' dock uses that screen's work area.
                Me.dockReferenceRectangle = Screen.GetWorkingArea(Me.Bounds)
                Me.standaloneBounds.Location = Me.Location
                If Me.nowPlayingPanel IsNot Nothing AndAlso Me.finderDockPosition = AnchorStyles.Top Then
                    Me.standaloneBounds.Y += Me.finderHeight + 1
                End If
                DialogStateStore.SetState(Of Rectangle)("Mini.Bounds", Me.standaloneBounds)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sets the minimum size, then forces the height to match it exactly, so the window always gets
    ''' the computed height. The width changes only if it is below the new minimum.
    ''' </summary>
    Private Sub UpdateLayout(minimum As System.Drawing.Size)

        Me.MinimumSize = minimum
        If Me.Height <> Me.MinimumSize.Height Then
            '  Setting height may not 'take' if the form is fully squashed.
            Me.Height = Me.MinimumSize.Height
        End If

    End Sub

    ''' <summary>
    ''' Returns a rectangle spanning the full working area width at the panel's docked height, along
    ''' the top or bottom edge. Any other style returns an empty rectangle, so callers pass only Top
    ''' or Bottom, as ApplyDockState does.
    ''' </summary>
    Private Function GetDockBounds(site As DockStyle) As Rectangle

        Dim dockBounds As Rectangle = Nothing
        Select Case site
            Case DockStyle.Top
                dockBounds = New Rectangle(Me.dockReferenceRectangle.Left, Me.dockReferenceRectangle.Top, Me.dockReferenceRectangle.Width, Me.layoutControl._dockedHeight)
            Case DockStyle.Bottom
                dockBounds = New Rectangle(Me.dockReferenceRectangle.Left, Me.dockReferenceRectangle.Bottom - Me.layoutControl._dockedHeight, Me.dockReferenceRectangle.Width, Me.layoutControl._dockedHeight)
        End Select
        Return dockBounds

    End Function

    ''' <summary>
    ''' Minimum size for the current layout. The wide layout adds fixed widths for the love button
    ''' and the rating stars when they are shown. The isMiniPlayer case freezes the current size.
    ''' The remaining case sums the artwork width, a text allowance and a button allowance, which is
    ''' 160 units when rating or love is shown and 60 otherwise. Both computed cases use the docked
    ''' height.
    ''' </summary>
    Private Function GetMinimumSize() As Size

        Dim result As Size
        If Me.allowWideLayout Then
            Dim totalWidth As Integer = DisplayScale.ScaleHorizontal(180) + DisplayScale.ScaleValue(200)
            If SettingsHub.MiniPlayerSettings.ShowLastFmLove Then
                totalWidth += DisplayScale.ScaleTable(22)
            End If
            If SettingsHub.MiniPlayerSettings.ShowRatings Then
                totalWidth += RatingControl.StarSize.Width + DisplayScale.ScaleTable(6)
            End If
            result = New Size(totalWidth, Me.layoutControl._dockedHeight)
        ElseIf Me.isMiniPlayer Then
            result = Me.Size
        Else
            result = New Size(Me.layoutControl._artworkSize + DisplayScale.ScaleHorizontal(180) + DisplayScale.ScaleValue(If(Not SettingsHub.MiniPlayerSettings.ShowRatings AndAlso Not SettingsHub.MiniPlayerSettings.ShowLastFmLove, 60, 160)) + DisplayScale.ScaleTable(26), Me.layoutControl._dockedHeight)
        End If
        Return result

    End Function

#End Region

#Region " Graphics "

    ''' <summary>
    ''' Adding the message filter here lets PreFilterMessage see mouse and key messages for every
    ''' control on the application thread from the moment the window is shown. The main window is
    ''' hidden at the same time.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        Application.AddMessageFilter(Me)
        Program.MainWindow.Visible = False
    End Sub

    ''' <summary>
    ''' Skips empty invalidations. Otherwise it fills the clipped area with the frame colour and
    ''' draws a one-pixel border whose colour depends on the layout: a softened mini player panel
    ''' colour, or a 75 percent blend of the compact player's panel and button accent.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)

        If e.ClipRectangle.Height > 0 Then
            BarImageRenderer.SkinColors.Frame.Normal.FillBackground(e.Graphics, e.ClipRectangle)
            Dim colour As Color
            If Not Me.allowWideLayout Then
                colour = BarImageRenderer.SkinColors.MiniPlayer.Panel.BlendWithBack(0.1)
            Else
                colour = ColorScheme.Blend(BarImageRenderer.SkinColors.CompactPlayer.Panel.BackColor, BarImageRenderer.SkinColors.CompactPlayer.Buttons.Normal.AccentColor, 0.75)
            End If
            Using pen As Pen = New Pen(colour)
                '	Draw a thin border around the edge of the form.
                e.Graphics.DrawRectangle(pen, 0, 0, Me.Width - 1, Me.Height - 1)
            End Using
        End If

    End Sub

#End Region

#Region " Messages "

    ''' <summary>
    ''' Window position changes go to FileServices first and still get default processing. Handled
    ''' app commands report 1 and skip default processing. The close command exits the whole
    ''' application through the command router and then still reaches the base handler. Maximise is
    ''' always swallowed, and a system move is swallowed while docked. All other messages pass
    ''' through the taskbar integration before the base handler.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)

        Select Case m.Msg

            Case WM_WINDOWPOSCHANGING
                FileServices.ProcessWindowPosChanging(Me, m.LParam)

            Case WM_APPCOMMAND
                If KeyBindings.ProcessAppCommand(m.LParam) Then
                    m.Result = New System.IntPtr(1)
                    Return
                End If

            Case WM_SYSCOMMAND
                ' Windows uses the low four bits of the system command word itself, so they are
                ' masked off before comparing.
                If (m.WParam.ToInt32() And &HFFF0) = SC_CLOSE Then
                    Program.CommandRouter.ExecuteCommand(MusicBee.ApplicationCommand.GeneralExitApplication, Nothing, Nothing)
                ElseIf ((m.WParam.ToInt32() And &HFFF0) = SC_MOVE AndAlso SettingsHub.MiniPlayerSettings.Dock <> DockStyle.None) OrElse (m.WParam.ToInt32() And &HFFF0) = SC_MAXIMIZE Then
                    m.Result = New System.IntPtr(1)
                    Return
                End If

            Case Else
                TaskbarIntegration.ProcessMessage(m)
        End Select

        MyBase.WndProc(m)

    End Sub

    ''' <summary>
    ''' Runs for the whole application thread, not just this form. A mouse move over the panel's
    ''' hover area while its controls are collapsed expands them. Every mouse move or leave restarts
    ''' releaseTimer, so collapsing waits until the mouse has been idle. Returning True consumes the
    ''' message, which can only happen for key bindings outside the mini player variant.
    ''' </summary>
    Private Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage

        If m.Msg = WM_MOUSEMOVE Then
            If Not Me.layoutControl._isCursorInside AndAlso m.HWnd = Me.layoutControl.Handle AndAlso Me.layoutControl.IsInHoverArea(DragDropHelper.PointFromLParam(m.LParam)) Then
                Me.layoutControl.SetDockedState(True)
            End If
            Me.releaseTimer.Stop()
            Me.releaseTimer.Start()
        ElseIf m.Msg = WM_MOUSELEAVE Then
            Me.releaseTimer.Stop()
            Me.releaseTimer.Start()
        End If

        Dim handled As Boolean
        If Me.isMiniPlayer Then
            handled = False
        Else
            handled = KeyBindings.ProcessKeyMessage(m)
        End If
        Return handled

    End Function

    ''' <summary>
    ''' Stops itself, so it fires once per restart. While the jump list is open nothing changes.
    ''' Otherwise, when the mouse is outside the window, the panel collapses if something is playing
    ''' and stays expanded if nothing is.
    ''' </summary>
    Private Sub ReleaseTimerTick(sender As Object, e As EventArgs)

        Me.releaseTimer.Stop()
        If Not Program.WindowManager.IsJumpListOpen() Then
            If Not Me.Bounds.Contains(Control.MousePosition) Then
                Me.layoutControl.SetDockedState(Not PlaybackService.IsPlaying())
            End If
        End If

    End Sub

    Private Sub EditNowPlaying(sender As Object, e As EventArgs)
        Program.EditNowPlaying()
    End Sub

    ''' <summary>
    ''' Draws the same border blend as the wide layout, sized from themeOverlayTarget, which must be
    ''' set while this handler is attached.
    ''' </summary>
    Private Sub OverlayPaint(sender As Object, e As PaintEventArgs)
        Using pen As Pen = New Pen(ColorScheme.Blend(BarImageRenderer.SkinColors.CompactPlayer.Panel.BackColor, BarImageRenderer.SkinColors.CompactPlayer.Buttons.Normal.AccentColor, 0.75))
            e.Graphics.DrawRectangle(pen, New Rectangle(0, 0, Me.themeOverlayTarget.Width - 1, Me.themeOverlayTarget.Height - 1))
        End Using
    End Sub

    ''' <summary>
    ''' Lets the nested panel raise this form's DockChange event; Visual Basic allows RaiseEvent
    ''' only inside the class that declares the event.
    ''' </summary>
    Private Sub NotifyDockChange()
        RaiseEvent DockChange()
    End Sub

#End Region

#Region " Panel "

    Partial Private NotInheritable Class MiniPlayerPanel
        Inherits TooltipControl

        ''' <summary>
        ''' Panel height, which the form reads for docked bounds, snap positions and the minimum
        ''' size. GetTextBounds also places text relative to it.
        ''' </summary>
        Public _dockedHeight As Integer
        ''' <summary>
        ''' Side of the square artwork area. ApplyState replaces the artwork renderer when this
        ''' exceeds the renderer's size.
        ''' </summary>
        Public _artworkSize As Integer
        ''' <summary>
        ''' True while the full control set is shown; False collapses the controls so the text and
        ''' the spectrum get more room. ApplyState forces it to True when the panel is docked or
        ''' nothing is playing.
        ''' </summary>
        Public _isCursorInside As Boolean = False
        ''' <summary>
        ''' Scaled padding added to the panel height in the large artwork layout.
        ''' </summary>
        Public ReadOnly _panelPadding As Integer = DisplayScale.ScaleValue(275) - 2
        Private ReadOnly _owner As MiniPlayerForm
        Private ReadOnly _seekBar As New SliderState(Me)
        Private ReadOnly _toolTip As New ToolTip()
        Private ReadOnly _volumeBar As New SliderState(Me)
        Private ReadOnly _levelMeter As New LevelMeter(Me)
        Private ReadOnly _hoverTimer As New System.Windows.Forms.Timer()
        Private ReadOnly _marquee As New MarqueeText(Me)
        Private ReadOnly _rating As New RatingControl(Me)
        ''' <summary>
        ''' Both flags are fixed in the constructor, so settings that would change them go through
        ''' the owner's DockChange rather than RefreshLayout.
        ''' </summary>
        Private ReadOnly _isCompact As Boolean
        Private ReadOnly _isLargeArtwork As Boolean
        Private _scheme As ColorScheme
        Private _previousSize As Size
        Private _volumePopup As HoverPopup = Nothing
        Private _barStyle As BarStyleKind = BarStyleKind.Default
        Private _artRenderer As FileServices.AlbumArtRenderer
        ''' <summary>
        ''' Play state captured when a seek drag starts, so that DragEnded resumes only if the track
        ''' was playing at that point.
        ''' </summary>
        Private _stateBeforeSeek As PlayState = PlayState.Undefined
        ''' <summary>
        ''' Text last shown in the seek tooltip, so the tooltip is shown again only when its text
        ''' changes. Nothing means the tooltip is hidden.
        ''' </summary>
        Private _seekToolTipText As String = Nothing
        Private _artworkDrawSize As Size
        ''' <summary>
        ''' Size of one character in each of the four configurable text fields, measured in that
        ''' field's font or in the base font when the field has none.
        ''' </summary>
        Private ReadOnly _fieldSizes As Size() = New Size(3) {}
        Private ReadOnly _textFont As Font
        Private ReadOnly _timeTextHeight As Integer
        Private _baseCharSize As Size
        ''' <summary>
        ''' Vertical shift of the text block, derived from how far the first field's font exceeds
        ''' the standard line height.
        ''' </summary>
        Private _textOffset As Integer
        Private ReadOnly _timeTextWidth As Integer
        ''' <summary>
        ''' Last drawn position and duration strings, compared so that only regions whose text
        ''' changed are invalidated.
        ''' </summary>
        Private _positionText As String = ""
        Private _durationText As String = ""
        Private ReadOnly _textColor As Color
        Private _positionBounds As Rectangle
        Private _durationBounds As Rectangle
        Private _currentTrack As MediaFile
        Private _loveImage As Bitmap
        Private _isModifierDown As Boolean
        Private _popupScheme As ColorScheme = Nothing
        Private _popupButtonScheme As ColorScheme = Nothing
        Private _volumeBounds As Rectangle
        ''' <summary>
        ''' Eleven buttons addressed by index: 0 love or ban, 1 rating, 2 previous, 3 play or pause,
        ''' 4 next, 5 mute, 6 now playing panel, 7 jump list, 8 minimise, 9 main window, 10 close.
        ''' </summary>
        Private ReadOnly _buttons As PanelButton() = New PanelButton(10) {}
        ''' <summary>
        ''' Set while a button, seek bar or volume bar press is in progress, so that the drag does
        ''' not also move or resize the window.
        ''' </summary>
        Private _isDragging As Boolean = False
        ''' <summary>
        ''' Index of the button under the mouse, or -1 for none.
        ''' </summary>
        Private _hoverButton As Integer = -1
        ''' <summary>
        ''' Star value hovered on the rating button, or -1 when the mouse is not over it.
        ''' </summary>
        Private _hoverRating As Double = -1
        Private ReadOnly _isDarkBack As Boolean
        ''' <summary>
        ''' Mouse screen position and window bounds at mouse down. _dragAnchor is None to move the
        ''' window or Right to resize it.
        ''' </summary>
        Private _dragStart As Point
        Private _dragStartBounds As Rectangle
        Private _dragAnchor As AnchorStyles

        ''' <summary>
        ''' Bitmaps shared by every panel instance and created once in the shared constructor.
        ''' ApplyState recolours the minimise, maximise and close bitmaps in place, so every
        ''' instance sees the change.
        ''' </summary>
        Private Shared ReadOnly _buttonGap As Integer
        Private Shared ReadOnly _meterHeight As Integer
        Private Shared ReadOnly _playImage As Bitmap
        Private Shared ReadOnly _playImagePressed As Bitmap
        Private Shared ReadOnly _pauseImage As Bitmap
        Private Shared ReadOnly _pauseImagePressed As Bitmap
        Private Shared ReadOnly _minimiseImage As Bitmap
        Private Shared ReadOnly _minimiseImagePressed As Bitmap
        Private Shared ReadOnly _maximiseImage As Bitmap
        Private Shared ReadOnly _maximiseImagePressed As Bitmap
        Private Shared ReadOnly _closeImage As Bitmap
        Private Shared ReadOnly _closeImagePressed As Bitmap
        Private Shared ReadOnly _volumeOnImage As Bitmap
        Private Shared ReadOnly _volumeOffImage As Bitmap
        Private Shared ReadOnly _nowPlayingImage As Bitmap
        Private Shared ReadOnly _nowPlayingImagePressed As Bitmap
        Private Shared ReadOnly _searchImage As Bitmap
        Private Shared ReadOnly _searchImagePressed As Bitmap
        Private Shared ReadOnly _loveImageOn As Bitmap
        Private Shared ReadOnly _banImageOn As Bitmap
        Private Shared ReadOnly _banImageHover As Bitmap
        Private Shared ReadOnly _banImageOff As Bitmap
        Private Shared ReadOnly _notLoveImageHover As Bitmap
        Private Shared ReadOnly _notLoveImageOff As Bitmap

        ''' <summary>
        ''' Context menu and its items, built by ShowContextMenu on the first right-click and reused
        ''' after that.
        ''' </summary>
        Private _contextMenu As PlacedContextMenu
        Private _panelLayoutMenu As ScreenAwareMenuItem
        Private _narrowLayoutItem As ScreenAwareMenuItem
        Private _spectrumItem As ScreenAwareMenuItem
        Private _loveButtonItem As ScreenAwareMenuItem
        Private _ratingItem As ScreenAwareMenuItem
        Private _wideLayoutItem As ScreenAwareMenuItem
        Private _largePictureItem As ScreenAwareMenuItem
        Private _playingTracksMenu As ScreenAwareMenuItem
        Private _showPlayingItem As ScreenAwareMenuItem
        Private _showUpcomingItem As ScreenAwareMenuItem
        Private _trackDetailsItem As ScreenAwareMenuItem
        Private _albumTracksItem As ScreenAwareMenuItem
        Private _thumbnailItem As ScreenAwareMenuItem
        Private _displayedFieldsItem As ScreenAwareMenuItem
        Private _configureTracksItem As ScreenAwareMenuItem
        Private _searchSeparator As ToolStripSeparator
        Private _searchItem As ScreenAwareMenuItem
        Private _windowSettingsMenu As ScreenAwareMenuItem
        Private _lyricsItem As ScreenAwareMenuItem
        Private _alwaysOnTopItem As ScreenAwareMenuItem
        Private _showInTaskbarItem As ScreenAwareMenuItem
        Private _notDockedItem As ScreenAwareMenuItem
        Private _dockTopItem As ScreenAwareMenuItem
        Private _dockBottomItem As ScreenAwareMenuItem

        ''' <summary>
        ''' Runs once per type, before first use. The pressed minimise, maximise and close icons
        ''' start as plain copies and get their colours later in ApplyState. Once the transport and
        ''' panel icons exist, both colours are replaced by softer panel blends unless small
        ''' controls are in use, so the tinted love and ban variants created below use those blends.
        ''' </summary>
        Shared Sub New()
            _buttonGap = DisplayScale.ScaleTable(30)
            _meterHeight = DisplayScale.ScaleTable(40)
            IconResources.LoadMiniPlayerIcons()
            Dim normalColor, highlightColor As Color
            Dim iconSize As Size
            If BarImageRenderer.DisplayConfig.UseSmallControls Then
                iconSize = DisplayScale.ScaleSize(15, 17)
            Else
                iconSize = DisplayScale.ScaleSize(20, 20)
            End If
            normalColor = BarImageRenderer.SkinColors.MiniPlayer.Buttons.Normal.AccentColor
            highlightColor = BarImageRenderer.SkinColors.MiniPlayer.Buttons.Pressed.AccentColor
            _playImage = ArtworkIcons.CreateArrowBitmap(iconSize, normalColor, Nothing)
            _playImagePressed = ArtworkIcons.CreateArrowBitmap(iconSize, highlightColor, Nothing)
            _pauseImage = ArtworkIcons.CreatePauseBitmap(iconSize, normalColor, Nothing)
            _pauseImagePressed = ArtworkIcons.CreatePauseBitmap(iconSize, highlightColor, Nothing)
            _minimiseImage = ImageLoader.CopyImage(IconResources.MiniPlayerMinimiseIcon)
            _minimiseImagePressed = ImageLoader.CopyImage(IconResources.MiniPlayerMinimiseIcon)
            _maximiseImage = ImageLoader.CopyImage(IconResources.MiniPlayerMaximiseIcon)
            _maximiseImagePressed = ImageLoader.CopyImage(IconResources.MiniPlayerMaximiseIcon)
            _closeImage = ImageLoader.CopyImage(IconResources.MiniPlayerCloseIcon)
            _closeImagePressed = ImageLoader.CopyImage(IconResources.MiniPlayerCloseIcon)
            _volumeOnImage = New Bitmap(DisplayScale.BaseUnit, DisplayScale.BaseUnit, PixelFormat.Format32bppPArgb)
            Using g As Graphics = Graphics.FromImage(_volumeOnImage)
                ArtworkIcons.DrawCheckMark(g, normalColor, True, False)
            End Using
            _volumeOffImage = New Bitmap(DisplayScale.BaseUnit, DisplayScale.BaseUnit, PixelFormat.Format32bppPArgb)
            Using g As Graphics = Graphics.FromImage(_volumeOffImage)
                g.DrawImage(_volumeOffImage, New Point(0, 0))
                ArtworkIcons.DrawCheckMark(g, normalColor, False, False)
            End Using
            _nowPlayingImage = ImageLoader.CopyImage(IconResources.PlayerToggleRightPanelIcon, normalColor)
            _nowPlayingImagePressed = ImageLoader.CopyImage(_nowPlayingImage, highlightColor)
            _searchImage = ImageLoader.CopyImage(IconResources.PlayerSearchIcon, normalColor)
            _searchImagePressed = ImageLoader.CopyImage(IconResources.PlayerSearchIcon, highlightColor)
            If Not BarImageRenderer.DisplayConfig.UseSmallControls Then
                normalColor = BarImageRenderer.SkinColors.MiniPlayer.Panel.BlendWithBack(0.25)
                highlightColor = BarImageRenderer.SkinColors.MiniPlayer.Panel.BlendWithBack(0.6)
            End If
            _loveImageOn = IconResources.MiniPlayerLastFmLoveIcon
            If IconResources.SpareBitmapVc IsNot Nothing Then
                _notLoveImageHover = IconResources.SpareBitmapVc
            Else
                _notLoveImageHover = ImageLoader.CopyImage(IconResources.MiniPlayerLastFmNotLoveIcon, highlightColor)
            End If
            If IconResources.IsMiniPlayerReady Then
                _notLoveImageOff = IconResources.MiniPlayerLastFmNotLoveIcon
            Else
                _notLoveImageOff = ImageLoader.CopyImage(IconResources.MiniPlayerLastFmNotLoveIcon, normalColor)
            End If
            _banImageOn = IconResources.MiniPlayerLastFmBanIcon
            _banImageHover = ImageLoader.CopyImage(IconResources.MiniPlayerLastFmBanIcon, highlightColor)
            _banImageOff = ImageLoader.CopyImage(IconResources.LastFmNotBanAlias, normalColor)
        End Sub

        ''' <summary>
        ''' Reads the layout kind once. Compact layouts use the smaller font and skip field
        ''' measurement, and large artwork only applies to a floating, non-compact layout. Buttons
        ''' get images by index, sliders, marquee and rating get colours from the compact or mini
        ''' player skin, and the panel subscribes to queue, playback, artwork and modifier events,
        ''' all of which Dispose removes.
        ''' </summary>
        Public Sub New(owner As MiniPlayerForm)
            _owner = owner
            SetStyle(ControlStyles.UserPaint Or ControlStyles.Opaque Or ControlStyles.AllPaintingInWmPaint, True)
            _isCompact = SettingsHub.MiniPlayerSettings.IsCompactLayout()
            _isLargeArtwork = Not _isCompact AndAlso SettingsHub.MiniPlayerSettings.LargeArtwork AndAlso SettingsHub.MiniPlayerSettings.Dock = DockStyle.None
            If Not _isCompact Then
                _textFont = Fonts.SmallFont
                MeasureFieldSizes()
            Else
                _textFont = Fonts.SmallerFont
            End If
            Dim iconSize As Size
            Dim index As Integer
            Dim fillColor As Color
            ' Measured against a worst-case position and remaining time string, so the time area
            ' is wide enough for tracks an hour or longer.
            Dim textSize As Size = TextRenderHelper.MeasureText("9:99:99/ -9:99:99", _textFont)
            _timeTextHeight = textSize.Height
            _timeTextWidth = textSize.Width
            _marquee.SetEnabled(_isCompact)
            _marquee.SetHovered(SettingsHub.MiniPlayerSettings.TextScrollEnabled() AndAlso PlaybackService.IsPlaying())
            _levelMeter.ForceRedraw = _isLargeArtwork
            ' The spectrum meter starts enabled only in the large layout. ApplyState can also
            ' enable it while the controls are collapsed.
            _levelMeter.SetEnabled(_isLargeArtwork)
            ' All buttons start enabled. UpdateTransportButtons later disables previous and next
            ' when the queue has no track before or after the current one.
            For index = 0 To _buttons.Length - 1
                _buttons(index).IsFrameActive = True
            Next
            If BarImageRenderer.DisplayConfig.UseSmallControls Then
                iconSize = DisplayScale.ScaleSize(9, 11)
            Else
                iconSize = DisplayScale.ScaleSize(16, 16)
            End If
            _buttons(2).SetImages(ArtworkIcons.CreatePlayBitmap(iconSize, BarImageRenderer.SkinColors.MiniPlayer.Buttons.Normal.AccentColor, Nothing), ArtworkIcons.CreatePlayBitmap(iconSize, BarImageRenderer.SkinColors.MiniPlayer.Buttons.Hover.AccentColor, Nothing), ArtworkIcons.CreatePlayBitmap(iconSize, BarImageRenderer.SkinColors.MiniPlayer.Buttons.Pressed.AccentColor, Nothing))
            _buttons(3).SetImages(_playImage, Nothing, _playImagePressed)
            _buttons(4).SetImages(ArtworkIcons.CreateRotatedPlayBitmap(iconSize, BarImageRenderer.SkinColors.MiniPlayer.Buttons.Normal.AccentColor, Nothing), ArtworkIcons.CreateRotatedPlayBitmap(iconSize, BarImageRenderer.SkinColors.MiniPlayer.Buttons.Hover.AccentColor, Nothing), ArtworkIcons.CreateRotatedPlayBitmap(iconSize, BarImageRenderer.SkinColors.MiniPlayer.Buttons.Pressed.AccentColor, Nothing))
            _buttons(5).SetImages(_volumeOnImage, Nothing, _volumeOnImage)
            _buttons(7).SetImages(_searchImage, Nothing, _searchImagePressed)
            _buttons(6).SetImages(_nowPlayingImage, Nothing, _nowPlayingImagePressed)
            _buttons(8).SetImages(_minimiseImage, Nothing, _minimiseImagePressed)
            _buttons(9).SetImages(_maximiseImage, Nothing, _maximiseImagePressed)
            _buttons(10).SetImages(_closeImage, Nothing, _closeImagePressed)
            _isDarkBack = ColorScheme.IsDark(BarImageRenderer.SkinColors.MiniPlayer.Panel.BackColor)
            ' Volume fill is the button accent blended with the panel background at 0.25. The
            ' popup's accent reuses this colour.
            fillColor = ColorScheme.Blend(BarImageRenderer.SkinColors.MiniPlayer.Buttons.Normal.AccentColor, If(_isCompact, BarImageRenderer.SkinColors.CompactPlayer.Panel.BackColor, BarImageRenderer.SkinColors.MiniPlayer.Panel.BackColor), 0.25)
            _volumeBar.FillColor = fillColor
            _volumeBar.SetThumbBitmap(New Bitmap(DisplayScale.ScaleTable(8), DisplayScale.ScaleTable(4), PixelFormat.Format32bppPArgb))
            Using g As Graphics = Graphics.FromImage(_volumeBar.GetThumbBitmap())
                g.Clear(BarImageRenderer.SkinColors.MiniPlayer.Buttons.Normal.AccentColor)
            End Using
            _volumeBar.FillBrush = New SolidBrush(fillColor)
            _popupScheme = BarImageRenderer.SkinColors.MiniPlayer.Panel
            _popupScheme.AccentColor = fillColor
            _popupButtonScheme = BarImageRenderer.SkinColors.MiniPlayer.Buttons.Normal
            ' Gives the popup buttons a visible background when the skin leaves it empty.
            If _popupButtonScheme.BackColor.IsEmpty Then
                _popupButtonScheme.BackColor = _popupButtonScheme.AccentColor
            End If
            If BarImageRenderer.DisplayConfig.UseSmallControls Then
                _seekBar.TrackPadding.Top = DisplayScale.ScaleTable(2)
            End If
            ' The seek thumb is 4 units tall in the compact and large layouts and 6 otherwise. It
            ' stays hidden until a seekable track plays.
            _seekBar.SetThumbBitmap(New Bitmap(DisplayScale.ScaleTable(8), DisplayScale.ScaleTable(If(_isCompact OrElse _isLargeArtwork, 4, 6)), PixelFormat.Format32bppPArgb))
            _seekBar.DrawThumb = False
            If _isCompact Then
                _textColor = BarImageRenderer.SkinColors.CompactText.AccentColor
                _seekBar.FillBrush = New SolidBrush(BarImageRenderer.SkinColors.CompactPlayer.SeekBar.BorderColor)
                _seekBar.Theme.BackColor = BarImageRenderer.SkinColors.CompactPlayer.SeekBar.BackColor
                _seekBar.Theme.AccentColor = BarImageRenderer.SkinColors.CompactPlayer.SeekBar.BorderColor
                _seekBar.FillColor = ColorScheme.ShiftBrightness(BarImageRenderer.SkinColors.CompactPlayer.Panel.BackColor, 0.08F)
                Using g As Graphics = Graphics.FromImage(_seekBar.GetThumbBitmap())
                    g.Clear(BarImageRenderer.SkinColors.CompactPlayer.SeekBar.BorderColor)
                End Using
                _marquee.Configure(BarImageRenderer.SkinColors.CompactText.BackColor, BarImageRenderer.SkinColors.CompactText.AccentColor, _textFont)
                _rating.Theme.AccentColor = BarImageRenderer.SkinColors.CompactText.BlendWithBack(0.55)
                _rating.Theme.HoverColor = BarImageRenderer.SkinColors.CompactText.BlendWithBack(0.12)
            Else
                _textColor = BarImageRenderer.SkinColors.MiniPlayer.Panel.BlendWithBack(If(Not _isDarkBack, 55, 75) / 100)
                _seekBar.FillBrush = New SolidBrush(If(BarImageRenderer.SkinColors.MiniPlayer.SeekBar.AccentColor.A = 0, BarImageRenderer.SkinColors.MiniPlayer.SeekBar.BorderColor, BarImageRenderer.SkinColors.MiniPlayer.SeekBar.AccentColor))
                _seekBar.Theme.BackColor = BarImageRenderer.SkinColors.MiniPlayer.SeekBar.BackColor
                _seekBar.Theme.AccentColor = BarImageRenderer.SkinColors.MiniPlayer.SeekBar.BorderColor
                _seekBar.FillColor = BarImageRenderer.SkinColors.MiniPlayer.SeekBar.BackColor
                Using g As Graphics = Graphics.FromImage(_seekBar.GetThumbBitmap())
                    g.Clear(BarImageRenderer.SkinColors.MiniPlayer.SeekThumb.AccentColor)
                End Using
                _rating.Theme.AccentColor = BarImageRenderer.SkinColors.MiniPlayer.Panel.BlendWithBack(0.55)
                _rating.Theme.HoverColor = BarImageRenderer.SkinColors.MiniPlayer.Panel.BlendWithBack(0.12)
            End If
            _rating.AddChangedHandler(New EventHandler(AddressOf Rating_Changed))
            UpdateThumbVisibility(PlaybackService.GetPlayingTrack())
            UpdateTransportButtons()
            ' Two seconds after the jump list toggles, HoverTimer_Tick rechecks where the mouse
            ' is.
            _hoverTimer.Interval = 2000
            AddHandler _hoverTimer.Tick, AddressOf HoverTimer_Tick
            _seekBar.AddDragStarting(New CancelEventHandler(AddressOf SeekBar_DragStarting))
            _seekBar.AddValueChanged(New EventHandler(AddressOf SeekBar_ValueChanged))
            ' On release, a deferred seek is carried out once, at the slider's 0 to 1 value times
            ' the duration; 0.5 of a 240000 ms track seeks to 120000 ms. The seek then ends, and
            ' playback resumes only if it was playing when the drag began.
            _seekBar.AddDragEnded(New EventHandler(Sub(sender As Object, e As EventArgs)
                                                       Dim track As MediaFile = PlaybackService.GetPlayingTrack()
                                                       If track IsNot Nothing AndAlso PlaybackService.IsSeekDeferred() Then
                                                           PlaybackService.SeekTo(New PlaybackTime(CInt(_seekBar.GetValue() * track.GetDurationValue().Milliseconds)))
                                                       End If
                                                       PlaybackService.EndSeek()
                                                       If _stateBeforeSeek = PlayState.Playing Then
                                                           PlaybackService.SetSeekPause(False)
                                                       End If
                                                   End Sub))
            _volumeBar.AddValueChanged(New EventHandler(AddressOf VolumeBar_ValueChanged))
            NowPlayingQueue.AddQueueChanged(New NowPlayingQueue.VoidHandler(AddressOf OnQueueChanged))
            NowPlayingQueue.AddProgressChanged(New NowPlayingQueue.ProgressHandler(AddressOf OnProgressChanged))
            NowPlayingQueue.AddPlayStateChanged(New NowPlayingQueue.PlayStateHandler(AddressOf OnPlayStateChanged))
            NowPlayingQueue.AddTrackSelected(New NowPlayingQueue.TrackSelectedHandler(AddressOf OnTrackChanged))
            NowPlayingQueue.AddTrackPlayed(New NowPlayingQueue.TrackPlayedHandler(AddressOf OnTrackChanged))
            PlaybackService.AddTrackLoading(New PlaybackService.TrackLoadingHandler(AddressOf OnTrackLoading))
            PlaybackService.AddTrackLoaded(New PlaybackService.TrackLoadedHandler(AddressOf OnTrackLoaded))
            PlaybackService.AddPositionChanged(New PlaybackService.RefreshCallback(AddressOf OnPositionChanged))
            NowPlayingQueue.AddShuffleChanged(New NowPlayingQueue.ShuffleChangedHandler(AddressOf OnShuffleChanged))
            PlaybackService.AddMuteChanged(New PlaybackService.MuteChangedHandler(AddressOf OnMuteChanged))
            PlaybackService.AddVolumeChanged(New PlaybackService.VolumeChangedHandler(AddressOf OnVolumeChanged))
            ArtworkService2.ArtworkRetriever.AddArtworkChanged(New ArtworkService2.ArtworkRetriever.ArtworkChangedHandler(AddressOf OnArtworkChanged))
            KeyBindings.AddModifierChanged(New KeyBindings.ModifierChangedHandler(AddressOf OnModifierChanged))
        End Sub

        ''' <summary>
        ''' Removes every handler added in the constructor; otherwise the static services would keep
        ''' this panel reachable and keep calling into it after disposal. Delegates built from the
        ''' same method and target compare equal, so the fresh delegates match the ones registered.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            NowPlayingQueue.RemoveProgressChanged(New NowPlayingQueue.ProgressHandler(AddressOf OnProgressChanged))
            NowPlayingQueue.RemovePlayStateChanged(New NowPlayingQueue.PlayStateHandler(AddressOf OnPlayStateChanged))
            NowPlayingQueue.RemoveQueueChanged(New NowPlayingQueue.VoidHandler(AddressOf OnQueueChanged))
            NowPlayingQueue.RemoveTrackSelected(New NowPlayingQueue.TrackSelectedHandler(AddressOf OnTrackChanged))
            NowPlayingQueue.RemoveTrackPlayed(New NowPlayingQueue.TrackPlayedHandler(AddressOf OnTrackChanged))
            PlaybackService.RemoveTrackLoading(New PlaybackService.TrackLoadingHandler(AddressOf OnTrackLoading))
            PlaybackService.RemoveTrackLoaded(New PlaybackService.TrackLoadedHandler(AddressOf OnTrackLoaded))
            PlaybackService.RemovePositionChanged(New PlaybackService.RefreshCallback(AddressOf OnPositionChanged))
            NowPlayingQueue.RemoveShuffleChanged(New NowPlayingQueue.ShuffleChangedHandler(AddressOf OnShuffleChanged))
            PlaybackService.RemoveMuteChanged(New PlaybackService.MuteChangedHandler(AddressOf OnMuteChanged))
            PlaybackService.RemoveVolumeChanged(New PlaybackService.VolumeChangedHandler(AddressOf OnVolumeChanged))
            ArtworkService2.ArtworkRetriever.RemoveArtworkChanged(New ArtworkService2.ArtworkRetriever.ArtworkChangedHandler(AddressOf OnArtworkChanged))
            KeyBindings.RemoveModifierChanged(New KeyBindings.ModifierChangedHandler(AddressOf OnModifierChanged))
            _hoverTimer.Dispose()
            _seekBar.Release()
            _toolTip.Dispose()
            _artRenderer.Release()
            _marquee.Dispose()
            _levelMeter.Release()
            _volumeBar.Release()
            If _volumePopup IsNot Nothing Then
                _volumePopup.Dispose()
            End If
            If _contextMenu IsNot Nothing Then
                _contextMenu.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Reapplies settings without rebuilding. Setting _isSuppressed makes
        ''' OnPreferredSizeChanged lay out again. Non-compact layouts take colours from the skin and
        ''' remeasure fonts. The collapsed state is reset, the rating and love buttons get their
        ''' hidden flags from the settings, the shared window icons are recoloured, elements are
        ''' laid out and the volume slider is synced. The track display is refreshed only while the
        ''' player is active.
        ''' </summary>
        Public Overrides Sub ApplyState(Optional force As Boolean = False)
            _isSuppressed = True
            If Not _isCompact Then
                _scheme = BarImageRenderer.SkinColors.MiniPlayer.Panel
                If _isLargeArtwork Then
                    _scheme.GradientEndColor = _scheme.BackColor
                End If
                BackColor = _scheme.BackColor
                ForeColor = _scheme.AccentColor
                MeasureFieldSizes()
            End If
            ' Docked panels and idle players keep their controls shown. Only a floating player
            ' that is playing can collapse them.
            _isCursorInside = SettingsHub.MiniPlayerSettings.Dock <> DockStyle.None OrElse Not PlaybackService.IsPlaying()
            _buttons(1).SetHidden(SettingsHub.MiniPlayerSettings.ShowRatings)
            _buttons(0).SetHidden(SettingsHub.MiniPlayerSettings.ShowLastFmLove)
            Dim normalColor, pressedColor As Color
            If _isLargeArtwork Then
                ' The large artwork layout uses fixed grey window icons, independent of the skin.
                normalColor = Color.FromArgb(70, 70, 70)
                pressedColor = Color.FromArgb(115, 115, 115)
            Else
                normalColor = BarImageRenderer.SkinColors.MiniPlayer.Buttons.Normal.AccentColor
                pressedColor = BarImageRenderer.SkinColors.MiniPlayer.Buttons.Pressed.AccentColor
            End If
            ImageLoader.RecolourImage(_minimiseImage, normalColor)
            ImageLoader.RecolourImage(_minimiseImagePressed, pressedColor)
            ImageLoader.RecolourImage(_maximiseImage, normalColor)
            ImageLoader.RecolourImage(_maximiseImagePressed, pressedColor)
            ImageLoader.RecolourImage(_closeImage, normalColor)
            ImageLoader.RecolourImage(_closeImagePressed, pressedColor)
            LayoutElements()
            _volumeBar.SetValue(PlaybackService.GetVolume())
            If Not _isCompact Then
                ' The renderer only grows; a smaller artwork size keeps the larger surface.
                If _artworkSize > _artRenderer.GetSize() Then
                    _artRenderer.Release()
                    _artRenderer = New FileServices.AlbumArtRenderer(New Size(_artworkSize, _artworkSize))
                End If
                ' The meter shows only with the spectrum setting on, and then in the large layout
                ' or while the controls are collapsed.
                _levelMeter.SetEnabled(SettingsHub.MiniPlayerSettings.ShowSpectrum AndAlso (_isLargeArtwork OrElse Not _isCursorInside))
                If SettingsHub.MiniPlayerSettings.ShowSpectrum Then
                    _levelMeter.Colors = _scheme
                    ' With a gradient background, the meter's gradient is cut from the panel
                    ' gradient at the meter's height. A meter spanning 60 to 100 in a 100-high
                    ' panel blends at about 0.6 and 1.0, matching the background behind it.
                    If CInt(_scheme.GradientStyle) <> 0 Then
                        _levelMeter.Colors.BackColor = ColorScheme.Blend(_scheme.GradientEndColor, _scheme.BackColor, (_levelMeter.GetBounds().Top - 0.5) / GetContentBounds().Height)
                        _levelMeter.Colors.GradientEndColor = ColorScheme.Blend(_scheme.GradientEndColor, _scheme.BackColor, _levelMeter.GetBounds().Bottom / GetContentBounds().Height)
                    End If
                    _levelMeter.Colors.BorderColor = Color.Empty
                    UpdateMeterColors()
                    _levelMeter.BuildSurface()
                End If
            End If
            If NowPlayingQueue.IsPlayerActive() Then
                UpdateTrackDisplay(PlaybackService.GetPlayingTrack())
            End If
        End Sub

        ''' <summary>
        ''' A lighter alternative to DockChange for settings that do not touch the read-only layout
        ''' flags. In the large artwork layout, the owner's height is first set to the new panel
        ''' height.
        ''' </summary>
        Private Sub RefreshLayout()
            If _isLargeArtwork Then
                _owner.Height = ComputePanelHeight(False)
            End If
            ApplyState(False)
            Invalidate()
        End Sub

        ''' <summary>
        ''' Measures an X in the base font and in each field's font, using the base size for fields
        ''' without a font. The text offset is 3 units in the large layout and zero when there is no
        ''' first field font. Otherwise it is half the excess of that font's height over the line
        ''' height, so a 20-pixel font with a 16-pixel line gives 2.
        ''' </summary>
        Private Sub MeasureFieldSizes()
            Using g As Graphics = CreateGraphics()
                _baseCharSize = TextRenderer.MeasureText(g, "X", Fonts.BaseFont, System.Drawing.Size.Empty, TextFormatFlags.NoPadding)
                For index As Integer = 0 To 3
                    _fieldSizes(index) = If(SettingsHub.MiniPlayerSettings.Fonts(index) Is Nothing, _baseCharSize, TextRenderer.MeasureText(g, "X", SettingsHub.MiniPlayerSettings.Fonts(index), System.Drawing.Size.Empty, TextFormatFlags.NoPadding))
                Next
            End Using
            If _isLargeArtwork Then
                _textOffset = DisplayScale.ScaleTable(3)
                Return
            End If
            If SettingsHub.MiniPlayerSettings.Fonts(0) Is Nothing Then
                _textOffset = 0
                Return
            End If
            Dim fontHeight As Integer = DisplayScale.GetFontHeight(SettingsHub.MiniPlayerSettings.Fonts(0))
            _textOffset = If(fontHeight <= DisplayScale.LineHeight, 0, (fontHeight - DisplayScale.LineHeight) \ 2)
        End Sub

        ''' <summary>
        ''' Refreshes only when the changed list is Nothing or contains the playing track.
        ''' </summary>
        Public Sub SetTrackItems(tracks As IList(Of MediaFile))
            Dim track As MediaFile = PlaybackService.GetPlayingTrack()
            If tracks Is Nothing OrElse DragDropUtil.IndexOfTrack(tracks, track) <> -1 Then
                UpdateTrackDisplay(track)
                Invalidate()
            End If
        End Sub

        ''' <summary>
        ''' Closes the volume popup whenever the panel moves, because the popup is placed in screen
        ''' coordinates when it opens.
        ''' </summary>
        Protected Overrides Sub OnLocationChanged(e As EventArgs)
            ShowVolumePopup(False)
        End Sub

        Protected Overrides Sub OnPreferredSizeChanged()
            If _isSuppressed Then
                LayoutElements()
            End If
        End Sub

        ''' <summary>
        ''' Compact layout: the larger of 26 scaled units and 26 plus the amount by which the time
        ''' text exceeds 15 pixels, so 19-pixel time text gives 30 when that beats the scaled 26.
        ''' Otherwise it adds the enabled field heights to 4 units, which is all fieldsOnly returns.
        ''' The full height adds a rating or love row, margins and the text offset, plus the meter,
        ''' padding and 30 units for large artwork.
        ''' </summary>
        Public Function ComputePanelHeight(fieldsOnly As Boolean) As Integer
            Dim total, index, result As Integer
            If _isCompact Then
                Dim minimum As Integer = DisplayScale.ScaleTable(26)
                Dim extra As Integer = _timeTextHeight - 15
                If 26 + extra > minimum Then
                    minimum = 26 + extra
                End If
                result = minimum
            Else
                total = DisplayScale.ScaleTable(4)
                For index = 0 To 3
                    If CByte(SettingsHub.MiniPlayerSettings.Fields(index)) <> 0 Then
                        total += _fieldSizes(index).Height
                    End If
                Next
                If fieldsOnly Then
                    result = total
                Else
                    If SettingsHub.MiniPlayerSettings.ShowLastFmLove OrElse SettingsHub.MiniPlayerSettings.ShowRatings Then
                        total += DisplayScale.BaseUnit
                    End If
                    total += DisplayScale.ScaleTable(4) + _textOffset + DisplayScale.ScaleTable(6)
                    If _isLargeArtwork Then
                        If SettingsHub.MiniPlayerSettings.ShowSpectrum Then
                            total += _meterHeight
                        End If
                        total += _panelPadding + DisplayScale.ScaleTable(30)
                    End If
                    ' A total below 50 scaled units, such as 40, is raised to 50.
                    result = If(total < DisplayScale.ScaleTable(50), DisplayScale.ScaleTable(50), total)
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Chooses the full or compact bar style by the width available. The compact style also
        ''' disables the volume slider, which is replaced by volume text. Compact layouts test the
        ''' item width, less the rating and love widths, against 640 units; other layouts test the
        ''' text width the full style would leave against 210 units.
        ''' </summary>
        Private Sub UpdateBarStyle()
            If _isCompact Then
                Dim available As Integer = ItemWidth
                If SettingsHub.MiniPlayerSettings.ShowRatings Then
                    available -= RatingControl.StarSize.Width + DisplayScale.ScaleTable(6)
                End If
                If SettingsHub.MiniPlayerSettings.ShowLastFmLove Then
                    available -= DisplayScale.ScaleTable(22)
                End If
                _barStyle = If(available < DisplayScale.ScaleValue(640), BarStyleKind.Compact, BarStyleKind.Full)
                _volumeBar.IsEnabled = Not (_barStyle = BarStyleKind.Compact)
                Return
            End If
            _barStyle = If(GetTextWidth(BarStyleKind.Full) < DisplayScale.ScaleValue(210), BarStyleKind.Compact, BarStyleKind.Full)
            _volumeBar.IsEnabled = Not (_barStyle = BarStyleKind.Compact)
        End Sub

        ''' <summary>
        ''' Painting goes through a double-buffered helper, which calls PaintContext.PaintPanel for
        ''' the content bounds with the original clip.
        ''' </summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim context As PaintContext = Nothing
            context = New PaintContext(context)
            context._owner = Me
            context._paintArgs = e
            Dim callback As New FileServices.PaintCallback(AddressOf context.PaintPanel)
            FileServices.PaintHelper.PaintBuffered(context._paintArgs.Graphics, callback, GetContentBounds(), context._paintArgs.ClipRectangle)
        End Sub

        ''' <summary>
        ''' The compact bar style writes the volume as text and the full style draws the slider;
        ''' each draws only when its area meets the clip.
        ''' </summary>
        Private Sub DrawVolume(g As Graphics, clip As Rectangle)
            If _barStyle = BarStyleKind.Compact Then
                If _volumeBounds.IntersectsWith(clip) Then
                    BarImageRenderer.SkinColors.MiniPlayer.Buttons.Normal.DrawAlignedText(g, PlaybackService.GetVolumeText(), Fonts.SmallerFont, _volumeBounds, ContentAlignment.MiddleLeft, TextFlags.None, TextTrimming.None, 1)
                    Return
                End If
            ElseIf _volumeBar.Bounds.IntersectsWith(clip) Then
                _volumeBar.Draw(g, Nothing, Single.MinValue)
            End If
        End Sub

        ''' <summary>
        ''' The text block's height is the enabled field heights plus a rating or love row and the
        ''' text offset, plus the meter in the large layout. Large artwork places the block at the
        ''' bottom, 6 units above the edge, across the width less 10 units. Otherwise it is centred
        ''' vertically to the right of the artwork, with the width from GetTextWidth.
        ''' </summary>
        Private Function GetTextBounds() As Rectangle
            Dim textBounds As Rectangle
            Dim total As Integer = 0
            For index As Integer = 0 To 3
                If CByte(SettingsHub.MiniPlayerSettings.Fields(index)) <> 0 Then
                    total += _fieldSizes(index).Height
                End If
            Next
            If SettingsHub.MiniPlayerSettings.ShowLastFmLove OrElse SettingsHub.MiniPlayerSettings.ShowRatings Then
                total += DisplayScale.BaseUnit
            End If
            total += _textOffset
            If _isLargeArtwork Then
                If SettingsHub.MiniPlayerSettings.ShowSpectrum Then
                    total += _meterHeight
                End If
                textBounds = New Rectangle(DisplayScale.ScaleTable(5), _dockedHeight - total - DisplayScale.ScaleTable(6), ItemWidth - DisplayScale.ScaleTable(10), total)
            Else
                textBounds = New Rectangle(_artworkSize + DisplayScale.ScaleTable(5), (_dockedHeight - total - DisplayScale.ScaleTable(6)) \ 2, GetTextWidth(_barStyle), total)
            End If
            Return textBounds
        End Function

        ''' <summary>
        ''' With the controls collapsed, the text runs to the spectrum meter's left edge, or across
        ''' the full width when the meter is off. With the controls shown, it stops short of button
        ''' 6 by fixed allowances for the buttons and volume, the volume allowance being 59 units in
        ''' the full style and 21 in compact. Both results then lose the artwork width and 10 units.
        ''' </summary>
        Private Function GetTextWidth(style As BarStyleKind) As Integer
            Return If(Not _isCursorInside, If(Not _levelMeter.GetEnabled(), ItemWidth, _levelMeter.GetBounds().Left), _buttons(6).GetLeft() - (DisplayScale.ScaleTable(21) + DisplayScale.ScaleTable(If(style = BarStyleKind.Compact, 21, 59))) - (DisplayScale.ScaleTable(12) + DisplayScale.BaseUnit) - (DisplayScale.ScaleTable(30) + DisplayScale.ScaleTable(26)) - (DisplayScale.ScaleTable(6) + DisplayScale.ScaleTable(26)) * 2) - _artworkSize - DisplayScale.ScaleTable(10)
        End Function

        ''' <summary>
        ''' A queue change can alter the neighbouring tracks and the playing track, so the buttons
        ''' and the display are refreshed and the whole panel is repainted.
        ''' </summary>
        Private Sub OnQueueChanged()
            UpdateTransportButtons()
            UpdateTrackDisplay(PlaybackService.GetPlayingTrack())
            Invalidate()
        End Sub

        ''' <summary>
        ''' In the Ending state the thumb and buttons are left as they are. Marquee scrolling
        ''' follows whether playback is running in every state.
        ''' </summary>
        Private Sub OnPlayStateChanged(oldState As PlayState, newState As PlayState)
            If newState <> PlayState.Ending Then
                UpdateThumbVisibility(PlaybackService.GetPlayingTrack())
                UpdateTransportButtons()
                Invalidate(_buttons(3).Bounds)
            End If
            _marquee.SetHovered(SettingsHub.MiniPlayerSettings.TextScrollEnabled() AndAlso PlaybackService.IsPlaying())
        End Sub

        Private Sub OnProgressChanged(value As Boolean)
            UpdateTransportButtons()
        End Sub

        ''' <summary>
        ''' A new track collapses the controls only when they are shown, the jump list is closed and
        ''' the mouse is outside the window; otherwise a repaint is enough.
        ''' </summary>
        Private Sub OnTrackChanged(track As MediaFile)
            UpdateTrackDisplay(track)
            UpdateThumbVisibility(track)
            If Not _isCursorInside OrElse Program.WindowManager.IsJumpListOpen() OrElse _owner.Bounds.Contains(Control.MousePosition) Then
                Invalidate()
                Return
            End If
            SetDockedState(False)
        End Sub

        Private Sub OnShuffleChanged()
            UpdateTransportButtons()
        End Sub

        ''' <summary>
        ''' While a track loads, the seek bar animates and hides its thumb. OnTrackLoaded stops the
        ''' animation, and UpdateThumbVisibility brings the thumb back on the next state or track
        ''' change.
        ''' </summary>
        Private Sub OnTrackLoading(track As MediaFile)
            _seekBar.DrawThumb = False
            _seekBar.SetAnimating(True)
            UpdateTrackDisplay(track)
        End Sub

        Private Sub OnTrackLoaded()
            _seekBar.SetAnimating(False)
        End Sub

        Private Sub OnPositionChanged()
            UpdatePositionText(PlaybackService.GetPlayingTrack())
        End Sub

        ''' <summary>
        ''' Swaps the mute button image and shows the slider at zero while muted, restoring the real
        ''' volume on unmute.
        ''' </summary>
        Private Sub OnMuteChanged()
            If Not PlaybackService.IsMuted() Then
                _buttons(5).SetImages(_volumeOnImage, Nothing, _volumeOnImage)
            Else
                _buttons(5).SetImages(_volumeOffImage, Nothing, _volumeOffImage)
            End If
            Invalidate(_buttons(5).Bounds)
            If PlaybackService.IsMuted() Then
                _volumeBar.SetValue(0)
            Else
                _volumeBar.SetValue(PlaybackService.GetVolume())
            End If
            Invalidate(_volumeBounds)
        End Sub

        Private Sub OnVolumeChanged()
            _volumeBar.SetValue(PlaybackService.GetVolume())
            Invalidate()
        End Sub

        ''' <summary>
        ''' Tracks the modifier key that turns the love button into ban and makes the play button
        ''' prepare a stop.
        ''' </summary>
        Private Sub OnModifierChanged(isDown As Boolean)
            _isModifierDown = isDown
        End Sub

        ''' <summary>
        ''' The thumb is drawn only when the bar is not animating, playback is not stopped and a
        ''' non-stream track is present, which matches UpdatePositionText pinning the value to zero
        ''' for streams.
        ''' </summary>
        Private Sub UpdateThumbVisibility(track As MediaFile)
            _seekBar.DrawThumb = Not _seekBar.GetAnimating() AndAlso PlaybackService.CurrentState <> PlayState.Stopped AndAlso track IsNot Nothing AndAlso Not track.IsStream()
        End Sub

        ''' <summary>
        ''' Previous and next are enabled from the queue and invalidated only when their state
        ''' changes. The centre button shows play unless something is playing, when it shows pause.
        ''' </summary>
        Private Sub UpdateTransportButtons()
            Dim enabled As Boolean = NowPlayingQueue.HasPrevious()
            If enabled <> _buttons(2).IsFrameActive Then
                _buttons(2).IsFrameActive = enabled
                Invalidate(_buttons(2).Bounds)
            End If
            If PlaybackService.CurrentState <> PlayState.Playing Then
                _buttons(3).SetImages(_playImage, Nothing, _playImagePressed)
            Else
                _buttons(3).SetImages(_pauseImage, Nothing, _pauseImagePressed)
            End If
            enabled = NowPlayingQueue.HasNext()
            If enabled <> _buttons(4).IsFrameActive Then
                _buttons(4).IsFrameActive = enabled
                Invalidate(_buttons(4).Bounds)
            End If
        End Sub

        ''' <summary>
        ''' With no track, a new MediaFile carrying only a localised title is displayed, so the
        ''' later steps always have a track. The window title is set through Program.InvokeOnUi.
        ''' Compact layouts feed the title to the marquee; other layouts update the artwork.
        ''' </summary>
        Private Sub UpdateTrackDisplay(track As MediaFile)
            If track Is Nothing Then
                track = New MediaFile()
                track.SetTagValue(MusicBee.Media.TagCode.Title, Localiser.GetText("Main.msg.M-MMaP", "MusicBee - Music Manager and Player"))
            End If
            _currentTrack = track
            _loveImage = GetLoveImage(track, False)
            Program.InvokeOnUi(New MethodInvoker(Sub() Me.Text = NowPlayingQueue.GetWindowTitle(track)))
            Dim isDefault As Boolean
            If _isCompact Then
                _marquee.SetText(NowPlayingQueue.GetWindowTitle(track))
            Else
                ' TryGetArtwork returns whatever artwork is ready now and takes two callbacks that
                ' redraw later with default or loaded artwork. isDefault comes back True when the
                ' immediate result is the default, and then no disc placeholder is drawn for a
                ' missing image.
                Dim artwork As FileServices.ImageCodec = ArtworkService2.ArtworkRetriever.TryGetArtwork(New MethodInvoker(Sub() UpdateArtwork(Nothing, True)), New TrackStateHandler(Sub(loadedTrack As MediaFile, loadedArtwork As FileServices.ImageCodec, isDefaultArtwork As Boolean) UpdateArtwork(loadedArtwork, True)), isDefault)
                UpdateArtwork(artwork, Not isDefault)
            End If
            UpdatePositionText(track)
            ' Ratings are stored from 0 to 100 and shown as stars by dividing by 20, so 70 shows
            ' 3.5 stars. A negative rating means unrated and becomes -1.
            _rating.SetRating(If(track.GetRating() < 0, -1.0, track.GetRating() / 20))
        End Sub

        ''' <summary>
        ''' Scales artwork to fit the square while keeping its aspect ratio, so a 400 by 300 image
        ''' in a 100 square becomes 100 by 75. Large artwork centres it horizontally and aligns it
        ''' to the bottom, so 75 by 100 sits at X 12. Without artwork, the background is cleared and
        ''' a disc placeholder is drawn only if useDefaultArtwork is True. Compact layouts skip all
        ''' of this.
        ''' </summary>
        Private Sub UpdateArtwork(artwork As FileServices.ImageCodec, useDefaultArtwork As Boolean)
            If Not _isCompact Then
                If artwork Is Nothing Then
                    _artworkDrawSize = New Size(_artworkSize, _artworkSize)
                ElseIf artwork.GetWidth() > artwork.GetHeight() Then
                    _artworkDrawSize = New Size(_artworkSize, artwork.GetHeight() * _artworkSize \ artwork.GetWidth())
                Else
                    _artworkDrawSize = New Size(artwork.GetWidth() * _artworkSize \ artwork.GetHeight(), _artworkSize)
                End If
                _artRenderer.Render(New FileServices.PaintCallback(Sub(g As Graphics)
                                                                       Dim artBounds As New Rectangle(New Point(0, 0), _artworkDrawSize)
                                                                       If _isLargeArtwork Then
                                                                           artBounds.X = (_artworkSize - _artworkDrawSize.Width) \ 2
                                                                           artBounds.Y = _artworkSize - _artworkDrawSize.Height
                                                                       End If
                                                                       g.Clear(_scheme.BlendWithBack(If(Not _isLargeArtwork, 0.06, 0.1)))
                                                                       If artwork IsNot Nothing Then
                                                                           artwork.Draw(g, artBounds)
                                                                           Return
                                                                       End If
                                                                       If useDefaultArtwork Then
                                                                           ArtworkIcons.DrawDiscPlaceholder(g, artBounds, _scheme)
                                                                       End If
                                                                   End Sub))
                UpdateMeterColors()
                Invalidate(New Rectangle(1, 1, _artworkSize, _artworkSize))
            End If
        End Sub

        ''' <summary>
        ''' Artwork updates that carry no image are ignored, so the current picture stays.
        ''' </summary>
        Private Sub OnArtworkChanged(id As Integer, artwork As FileServices.ImageCodec)
            If artwork IsNot Nothing Then
                UpdateArtwork(artwork, True)
            End If
        End Sub

        ''' <summary>
        ''' The grid is a faint blend of foreground and background. Bars use the skin's spectrum
        ''' colour, or the foreground when that is empty. Under a contrast ratio of 5 the bar colour
        ''' is blended with the foreground by 1 - (5 - ratio) / 5, so a ratio of 3 gives 0.6. Low
        ''' and peak colours are the bar colour at alpha 40 and 200.
        ''' </summary>
        Private Sub UpdateMeterColors()
            _levelMeter.GridColor = ColorScheme.Blend(ForeColor, BackColor, 0.125)
            Dim barColor As Color = If(BarImageRenderer.SkinColors.MiniPlayer.SpectrumColor.IsEmpty, ForeColor, BarImageRenderer.SkinColors.MiniPlayer.SpectrumColor)
            If ColorScheme.GetContrastRatioOfColors(barColor, BackColor) < 5 Then
                barColor = ColorScheme.Blend(barColor, ForeColor, 1 - (5 - ColorScheme.GetContrastRatioOfColors(barColor, BackColor)) / 5)
            End If
            _levelMeter.LowColor = Color.FromArgb(40, barColor)
            _levelMeter.BarColor = barColor
            _levelMeter.PeakColor = Color.FromArgb(200, barColor)
            If _levelMeter.GetEnabled() Then
                Invalidate(_levelMeter.GetBounds())
            End If
        End Sub

        ''' <summary>
        ''' Tag value L means loved and B means banned, each with a compact or normal icon. Any
        ''' other value shows the not-loved icon, or the ban icon while the modifier is down, in
        ''' hover or normal tint. A missing track gets the plain not-loved icon.
        ''' </summary>
        Private Function GetLoveImage(track As MediaFile, isHover As Boolean) As Bitmap
            Dim image As Bitmap
            If track Is Nothing Then
                image = _notLoveImageOff
            Else
                Select Case track.GetTagValue(MusicBee.Media.TagCode.RatingLoveBan)
                    Case "L"
                        image = If(Not _isCompact, _loveImageOn, IconResources.MiniPlayerLastFmLoveIcon)
                    Case "B"
                        image = If(Not _isCompact, _banImageOn, IconResources.MiniPlayerLastFmBanIcon)
                    Case Else
                        If _isModifierDown Then
                            If isHover Then
                                image = _banImageHover
                            Else
                                image = _banImageOff
                            End If
                        ElseIf isHover Then
                            image = _notLoveImageHover
                        Else
                            image = _notLoveImageOff
                        End If
                End Select
            End If
            Return image
        End Function

        ''' <summary>
        ''' The inverse of the display scale: 3.5 stars stores 70, and a negative value stores -1
        ''' for unrated. The library is then told the rating tag changed.
        ''' </summary>
        Private Sub Rating_Changed(sender As Object, e As EventArgs)
            Dim track As MediaFile = PlaybackService.GetPlayingTrack()
            If track IsNot Nothing Then
                TrackLibrary.SetRating(track, If(_rating.GetRating() < 0, -1, CInt(_rating.GetRating() * 20)))
                Program.UpdateTracks(New MediaFile() {track}, MusicBee.Media.TagCode.Rating, False)
            End If
        End Sub

        ''' <summary>
        ''' Cancels the drag unless something is playing and can seek. Otherwise it remembers the
        ''' play state and pauses audio while the drag runs.
        ''' </summary>
        Private Sub SeekBar_DragStarting(sender As Object, e As CancelEventArgs)
            If Not PlaybackService.IsPlaying() OrElse Not PlaybackService.CanSeek() Then
                e.Cancel = True
                Return
            End If
            _stateBeforeSeek = PlaybackService.CurrentState
            If _stateBeforeSeek = PlayState.Playing Then
                PlaybackService.SetSeekPause(True)
            End If
        End Sub

        ''' <summary>
        ''' Seeks live while dragging: the 0 to 1 slider value times the duration in milliseconds,
        ''' so 0.25 of 200000 ms sets 50000 ms. Negative durations are skipped.
        ''' </summary>
        Private Sub SeekBar_ValueChanged(sender As Object, e As EventArgs)
            Dim track As MediaFile = PlaybackService.GetPlayingTrack()
            If track IsNot Nothing AndAlso PlaybackService.IsPlaying() Then
                Dim duration As Integer = track.GetDurationValue().Milliseconds
                If duration >= 0 Then
                    PlaybackService.SetPosition(CLng(New PlaybackTime(CInt(duration * _seekBar.GetValue()))), True, False)
                    UpdateSeekToolTip()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Shows the time under the mouse rather than the slider value, falling back to the current
        ''' seek position when the mouse maps to a negative time. The tooltip appears 26 units below
        ''' the seek bar, or 26 above it when 48 units below its top would pass the bottom of the
        ''' working area.
        ''' </summary>
        Private Sub UpdateSeekToolTip()
            Dim tipTop As Integer
            Dim tipText As String
            Dim track As MediaFile = PlaybackService.GetPlayingTrack()
            tipText = Nothing
            If track IsNot Nothing AndAlso PlaybackService.IsPlaying() Then
                Dim duration As Integer = track.GetDurationValue().Milliseconds
                If duration >= 0 Then
                    Dim position As New PlaybackTime(CInt(duration * _seekBar.PixelToValue(PointToClient(Control.MousePosition))))
                    If position._milliseconds < 0 Then
                        position = PlaybackService.GetSeekPosition()
                    End If
                    tipText = position.ToString()
                End If
            End If
            If tipText <> _seekToolTipText Then
                _seekToolTipText = tipText
                If tipText Is Nothing Then
                    _toolTip.Hide(Me)
                    Return
                End If
                tipTop = _seekBar.Bounds.Top
                If PointToScreen(New Point(0, tipTop)).Y + DisplayScale.ScaleTable(48) > Screen.GetWorkingArea(Control.MousePosition).Bottom Then
                    tipTop -= DisplayScale.ScaleTable(26)
                Else
                    tipTop += DisplayScale.ScaleTable(26)
                End If
                _toolTip.Show(tipText, Me, PointToClient(Control.MousePosition).X, tipTop)
            End If
        End Sub

        ''' <summary>
        ''' Large artwork shows elapsed and total time separately; other layouts format one string
        ''' against the duration, as elapsed or remaining time per the setting. Only changed text
        ''' regions are invalidated. The seek value is the elapsed fraction, so 30000 of 120000 ms
        ''' gives 0.25. It is zero for streams, missing tracks or unknown lengths, which also avoids
        ''' dividing by zero.
        ''' </summary>
        Private Sub UpdatePositionText(track As MediaFile)
            Dim trackDuration As Duration
            Dim positionText, durationText As String
            Dim changed As Boolean
            Dim position As PlaybackTime = PlaybackService.GetPosition()
            durationText = ""
            If track Is Nothing Then
                positionText = ""
                trackDuration = Duration.Zero()
            ElseIf _isLargeArtwork Then
                positionText = position.ToString()
                trackDuration = track.GetDurationValue()
                durationText = trackDuration.ToString()
            Else
                positionText = position.FormatAgainst(track.GetDurationValue(), Settings.PlayerShowRemaining)
                trackDuration = track.GetDurationValue()
            End If
            changed = durationText <> _durationText
            If positionText <> _positionText OrElse changed Then
                _positionText = positionText
                Invalidate(_positionBounds)
                If changed AndAlso Not _durationBounds.IsEmpty Then
                    _durationText = durationText
                    Invalidate(_durationBounds)
                End If
            End If
            If track Is Nothing OrElse track.IsStream() OrElse trackDuration.Milliseconds <= 0 Then
                _seekBar.SetValue(0)
                Return
            End If
            _seekBar.SetValue(position._milliseconds / trackDuration.Milliseconds)
        End Sub

        ''' <summary>
        ''' Moving the slider unmutes playback, so the new volume can be heard.
        ''' </summary>
        Private Sub VolumeBar_ValueChanged(sender As Object, e As EventArgs)
            PlaybackService.SetVolume(_volumeBar.GetValue())
            If PlaybackService.IsMuted() Then
                PlaybackService.SetMuted(False)
            End If
            Invalidate(_volumeBounds)
        End Sub

        ''' <summary>
        ''' Decides whether a mouse position should expand the controls. Outside the large layout,
        ''' or with neither rating nor love shown, the whole panel counts. Otherwise only points
        ''' more than 25 units above the lower of the rating and love buttons count, so that row
        ''' stays usable while collapsed.
        ''' </summary>
        Public Function IsInHoverArea(point As Point) As Boolean
            Dim result As Boolean
            If Not _isLargeArtwork OrElse (Not SettingsHub.MiniPlayerSettings.ShowRatings AndAlso Not SettingsHub.MiniPlayerSettings.ShowLastFmLove) Then
                result = True
            Else
                Dim limit As Integer = _buttons(1).GetY()
                If _buttons(0).GetY() > limit Then
                    limit = _buttons(0).GetY()
                End If
                result = point.Y < limit - DisplayScale.ScaleTable(25)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Sets _isCursorInside, which expands or collapses the controls. Redraw is suspended
        ''' during the relayout, and the Finally resumes it even if layout throws. Collapsing also
        ''' closes the volume popup.
        ''' </summary>
        Public Sub SetDockedState(inside As Boolean)
            _isCursorInside = inside
            FileServices.SuspendRedraw(Me)
            Try
                LayoutElements()
                If Not _isCompact Then
                    _levelMeter.SetEnabled(SettingsHub.MiniPlayerSettings.ShowSpectrum AndAlso (_isLargeArtwork OrElse Not _isCursorInside))
                End If
                If Not inside Then
                    ShowVolumePopup(False)
                End If
            Finally
                FileServices.ResumeRedraw(Me)
            End Try
        End Sub

        ''' <summary>
        ''' A left drag with capture and no button or slider press moves the window while keeping
        ''' the original offset between mouse and window; a left edge starting at 100 with a
        ''' 40-pixel mouse move lands at 140. A drag started on the right edge resizes instead,
        ''' setting the width to the start width plus the horizontal mouse travel.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            Dim index, hit As Integer
            Dim area As Rectangle
            Dim previousRating As Double
            If e.Button = MouseButtons.Left AndAlso Capture AndAlso Not _isDragging Then
                If _dragAnchor = AnchorStyles.None Then
                    Dim offset As New Point(Control.MousePosition.X - _dragStart.X + _dragStartBounds.X - _owner.Left, Control.MousePosition.Y - _dragStart.Y + _dragStartBounds.Y - _owner.Top)
                    _owner.Location = New Point(_owner.Left + offset.X, _owner.Top + offset.Y)
                    Return
                End If
                If _dragAnchor = AnchorStyles.Right Then
                    _owner.Width += Control.MousePosition.X - _dragStart.X + _dragStartBounds.Width - _owner.Width
                    Invalidate()
                    Return
                End If
            Else
                ' Outside the large layout, the right edge, or the strip beside it below the close
                ' button, shows a resize cursor while no now playing panel is attached.
                If Not _isLargeArtwork Then
                    If (e.Location.X >= ItemWidth - DisplayScale.ScaleTable(4) AndAlso e.Location.Y > _buttons(10).GetBottom()) OrElse e.Location.X >= ItemWidth - 1 Then
                        If _owner.nowPlayingPanel Is Nothing Then
                            Cursor = Cursors.SizeWE
                            Return
                        End If
                    End If
                End If
                If Cursor Is Cursors.SizeWE Then
                    Cursor = Cursors.Default
                End If
                ' Hit-tests each button with a 3-unit margin. With the controls shown, any visible
                ' button counts except love and rating in the large layout. With the controls
                ' collapsed, only the large layout's love and rating respond.
                hit = -1
                If _isCursorInside Then
                    For index = 0 To _buttons.Length - 1
                        If _buttons(index).GetVisible() Then
                            area = Rectangle.Inflate(_buttons(index).Bounds, DisplayScale.ScaleTable(3), DisplayScale.ScaleTable(3))
                            If area.Contains(e.Location) Then
                                If (index <> 0 AndAlso index <> 1) OrElse Not _isLargeArtwork Then
                                    hit = index
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                ElseIf _isLargeArtwork Then
                    area = Rectangle.Inflate(_buttons(0).Bounds, DisplayScale.ScaleTable(3), DisplayScale.ScaleTable(3))
                    If area.Contains(e.Location) Then
                        hit = 0
                    Else
                        area = Rectangle.Inflate(_buttons(1).Bounds, DisplayScale.ScaleTable(3), DisplayScale.ScaleTable(3))
                        If area.Contains(e.Location) Then
                            hit = 1
                        End If
                    End If
                End If
                ' Also runs while the mouse stays on the rating button, so the hovered star value
                ' follows it. The button being left is repainted, with the plain love image if it
                ' was love, and the new one with its hover image.
                If hit <> _hoverButton OrElse hit = 1 Then
                    If _hoverButton <> -1 Then
                        If _hoverButton = 0 Then
                            _loveImage = GetLoveImage(PlaybackService.GetPlayingTrack(), False)
                        End If
                        Invalidate(_buttons(_hoverButton).Bounds)
                    End If
                    _hoverButton = hit
                    previousRating = _hoverRating
                    If _hoverButton <> 1 Then
                        _hoverRating = -1
                    Else
                        ' The last argument tells the hover calculation whether the track already
                        ' has a rating.
                        _hoverRating = RatingControl.GetHoverRating(_buttons(1).GetLocation(), e.Location, Not (_currentTrack.GetRating() = -1))
                    End If
                    If _hoverRating <> previousRating Then
                        Invalidate(_buttons(1).Bounds)
                    End If
                    If _hoverButton <> -1 Then
                        If _hoverButton = 0 Then
                            _loveImage = GetLoveImage(PlaybackService.GetPlayingTrack(), True)
                        End If
                        Invalidate(_buttons(_hoverButton).Bounds)
                    End If
                End If
                ' The seek tooltip follows the mouse over the seek bar and is hidden once the
                ' mouse leaves it.
                If _seekBar.Bounds.Contains(e.Location) Then
                    UpdateSeekToolTip()
                ElseIf _seekToolTipText IsNot Nothing Then
                    _toolTip.Hide(Me)
                    _seekToolTipText = Nothing
                End If
                ' Left drags are forwarded to both sliders, which decide for themselves whether a
                ' drag of theirs is in progress.
                If e.Button = MouseButtons.Left Then
                    _seekBar.OnMouseMove(e)
                    _volumeBar.OnMouseMove(e)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Clears the hover state, repainting the button just left and the rating, and hides the
        ''' seek tooltip.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            If _hoverButton <> -1 Then
                If _hoverButton = 0 Then
                    _loveImage = GetLoveImage(PlaybackService.GetPlayingTrack(), False)
                End If
                Invalidate(_buttons(_hoverButton).Bounds)
                _hoverButton = -1
            End If
            If _hoverRating <> -1 Then
                _hoverRating = -1
                Invalidate(_buttons(1).Bounds)
            End If
            If _seekToolTipText IsNot Nothing Then
                _toolTip.Hide(Me)
                _seekToolTipText = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Records the drag start first, so OnMouseMove can move or resize from it. The order of
        ''' tests sets priority: right-click menu, resize edge, volume slider, top dock pause strip,
        ''' then for the left button the volume popup, buttons, position text and seek bar.
        ''' </summary>
        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            _dragAnchor = AnchorStyles.None
            _dragStart = Control.MousePosition
            _dragStartBounds = _owner.Bounds
            If e.Button = MouseButtons.Right Then
                ShowContextMenu(e.Location)
                Return
            End If
            If (e.Location.X >= ItemWidth - DisplayScale.ScaleTable(4) AndAlso e.Location.Y > _buttons(10).GetBottom()) OrElse e.Location.X >= ItemWidth - 1 Then
                _dragAnchor = AnchorStyles.Right
                Capture = True
                Return
            End If
            ' The volume slider accepts presses 3 units above or below its bounds, and only while
            ' the full bar style has enabled it.
            If Rectangle.Inflate(_volumeBar.Bounds, 0, DisplayScale.ScaleTable(3)).Contains(e.Location) AndAlso _volumeBar.IsEnabled Then
                _isDragging = True
                _volumeBar.OnMouseDown(e)
                Return
            End If
            ' With a top dock, the top 2 units of the panel toggle pause.
            If SettingsHub.MiniPlayerSettings.Dock = DockStyle.Top Then
                If e.Location.Y < DisplayScale.ScaleTable(2) Then
                    NowPlayingQueue.TogglePause()
                    Return
                End If
            End If
            If e.Button = MouseButtons.Left Then
                If _volumeBounds.Contains(e.Location) Then
                    ShowVolumePopup(_volumePopup Is Nothing)
                    Return
                End If
                ' A button press sets _isDragging so that it does not also move the window. With
                ' the modifier down, the play button prepares a stop instead of toggling pause.
                If _hoverButton <> -1 Then
                    _isDragging = True
                    Select Case _hoverButton
                        Case 8
                            _owner.WindowState = FormWindowState.Minimized
                        Case 9
                            Program.ShowMainWindow()
                        Case 10
                            ' Releases the app bar before the main window closes.
                            _owner.CleanupDocking()
                            Program.MainWindow.Close()
                        Case 2
                            NowPlayingQueue.PlayPrevious()
                        Case 3
                            If _isModifierDown Then
                                NowPlayingQueue.PrepareStop(False)
                                Return
                            End If
                            NowPlayingQueue.TogglePause()
                        Case 4
                            NowPlayingQueue.PlayNext()
                        Case 5
                            PlaybackService.SetMuted(Not PlaybackService.IsMuted())
                        Case 0
                            Dim track As MediaFile = PlaybackService.GetPlayingTrack()
                            Program.CommandRouter.ToggleLoveBan(New MediaFile() {track}, Not _isModifierDown)
                        Case 1
                            _rating.HandleClick(e.Location)
                        Case 6
                            _owner.ShowNowPlayingPanel(_owner.nowPlayingPanel Is Nothing)
                        Case 7
                            Program.WindowManager.ToggleJumpList(New MethodInvoker(AddressOf StartHoverTimer))
                    End Select
                    Return
                End If
                ' Clicking the time switches between elapsed and remaining display and redraws it
                ' at once.
                If _positionBounds.Contains(e.Location) Then
                    Settings.PlayerShowRemaining = Not Settings.PlayerShowRemaining
                    UpdatePositionText(PlaybackService.GetPlayingTrack())
                    Return
                End If
                ' The seek bar accepts presses up to 4 units above or below its bounds.
                If Rectangle.Inflate(_seekBar.Bounds, 0, DisplayScale.ScaleTable(4)).Contains(e.Location) Then
                    _isDragging = True
                    _seekBar.OnMouseDown(e)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Ends any slider drag and capture, so the next press starts from a clean state.
        ''' </summary>
        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            _seekBar.OnMouseUp()
            _volumeBar.OnMouseUp()
            Capture = False
            _isDragging = False
        End Sub

        Protected Overrides Sub OnMouseCaptureChanged(e As EventArgs)
            _isDragging = False
        End Sub

        ''' <summary>
        ''' Passed to the jump list toggle as its callback; the timer later rechecks whether the
        ''' mouse is over the panel.
        ''' </summary>
        Private Sub StartHoverTimer()
            _hoverTimer.Start()
        End Sub

        ''' <summary>
        ''' A double-click on empty panel area returns to the main window; double-clicks on buttons
        ''' are left to the press handling.
        ''' </summary>
        Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
            If _hoverButton = -1 Then
                Program.ShowMainWindow()
            End If
        End Sub

        ''' <summary>
        ''' Opens the popup at the volume area, centred vertically on it, unmuting first and
        ''' matching the owner's topmost state. Closing the popup disposes it and clears the field.
        ''' </summary>
        Private Sub ShowVolumePopup(show As Boolean)
            If show Then
                Dim popupLocation As New Point(If(_isCompact, _volumeBounds.Left, _volumeBounds.Left - 2), _volumeBounds.Top + (DisplayScale.BaseUnit - DisplayScale.LargeLineHeight) \ 2)
                PlaybackService.SetMuted(False)
                _volumePopup = New HoverPopup(PointToScreen(popupLocation), _popupScheme, _popupButtonScheme, PlaybackService.GetVolume()) With {.TopMost = _owner.TopMost}
                AddHandler _volumePopup.FormClosed, AddressOf VolumePopup_FormClosed
                _volumePopup.AddDismissed(New EventHandler(AddressOf VolumePopup_ValueChanged))
                _volumePopup.Show(_owner)
                Return
            End If
            If _volumePopup IsNot Nothing Then
                _volumePopup.Dispose()
                _volumePopup = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Applies the popup's value when the popup is dismissed.
        ''' </summary>
        Private Sub VolumePopup_ValueChanged(sender As Object, e As EventArgs)
            PlaybackService.SetVolume(_volumePopup.GetBoundValue())
            Invalidate(_volumeBounds)
        End Sub

        Private Sub VolumePopup_FormClosed(sender As Object, e As FormClosedEventArgs)
            ShowVolumePopup(False)
        End Sub

        ''' <summary>
        ''' The wheel delta is passed unchanged to the playback service.
        ''' </summary>
        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            PlaybackService.AdjustVolume(e.Delta)
        End Sub

        ''' <summary>
        ''' Rechecks after the delay: the controls stay shown when the mouse is over the content or
        ''' nothing is playing. The IsDisposed check covers a tick that arrives after disposal.
        ''' </summary>
        Private Sub HoverTimer_Tick(sender As Object, e As EventArgs)
            _hoverTimer.Stop()
            If Not IsDisposed Then
                _isCursorInside = GetContentBounds().Contains(PointToClient(Control.MousePosition)) OrElse Not PlaybackService.IsPlaying()
                Invalidate()
            End If
        End Sub

        ''' <summary>
        ''' Builds the menu once, then refreshes its check states each time it opens. Items that
        ''' pick one of several options mark the current choice as Indeterminate, while toggles use
        ''' Checked. Large picture is enabled only for a floating, non-compact layout, and the
        ''' search items are visible only while the now playing panel exists.
        ''' </summary>
        Private Sub ShowContextMenu(menuLocation As Point)
            If _contextMenu Is Nothing Then
                _contextMenu = New PlaybackContextMenu(False)
                _panelLayoutMenu = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.PanelLay", "Panel Layout"))
                _narrowLayoutItem = New ScreenAwareMenuItem(Localiser.GetText("Mini.msg,Narrow", "Narrow Layout"), New EventHandler(AddressOf NarrowLayout_Click))
                _wideLayoutItem = New ScreenAwareMenuItem(Localiser.GetText("Mini.msg,WideWAr", "Wide Layout (with Album Art)"), New EventHandler(AddressOf WideLayout_Click))
                _largePictureItem = New ScreenAwareMenuItem(Localiser.GetText("NP.menu.LarPicture", "Large Picture"), New EventHandler(AddressOf LargePicture_Click))
                _spectrumItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.ShSpVi", "Show Spectrum Visualisation"), New EventHandler(AddressOf Spectrum_Click))
                _ratingItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.ShRa", "Show Rating"), New EventHandler(Sub(sender As Object, e As EventArgs)
                                                                                                                           SettingsHub.MiniPlayerSettings.ShowRatings = Not SettingsHub.MiniPlayerSettings.ShowRatings
                                                                                                                           RefreshLayout()
                                                                                                                       End Sub))
                _loveButtonItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.SlB", "Show ""Love"" Button"), New EventHandler(Sub(sender As Object, e As EventArgs)
                                                                                                                                  SettingsHub.MiniPlayerSettings.ShowLastFmLove = Not SettingsHub.MiniPlayerSettings.ShowLastFmLove
                                                                                                                                  RefreshLayout()
                                                                                                                              End Sub))
                Dim configureItem As New ScreenAwareMenuItem(Localiser.ConfigureMenuText, New EventHandler(AddressOf ConfigureLayout_Click))
                _playingTracksMenu = New ScreenAwareMenuItem(Localiser.GetText("Main.msg.PlayiTraks", "Playing Tracks"))
                _showPlayingItem = New ScreenAwareMenuItem(Localiser.GetText("Main.msg.ShPlyTracks", "Show Playing Tracks"), New EventHandler(AddressOf ShowPlaying_Click))
                _showUpcomingItem = New ScreenAwareMenuItem(Localiser.GetText("Main.msg.ShUpcTracks", "Show Upcoming Tracks"), New EventHandler(AddressOf ShowUpcoming_Click))
                _trackDetailsItem = New ScreenAwareMenuItem(Localiser.TrackDetailsMenuText, New EventHandler(Sub(sender As Object, e As EventArgs)
                                                                                                                 SetPlaylistType(ThumbnailMode.TrackDetail)
                                                                                                             End Sub))
                _albumTracksItem = New ScreenAwareMenuItem(Localiser.AlbumAndTracksMenuText, New EventHandler(AddressOf AlbumTracks_Click))
                _thumbnailItem = New ScreenAwareMenuItem(Localiser.ThumbnailsMenuText, New EventHandler(AddressOf Thumbnails_Click))
                _displayedFieldsItem = New ScreenAwareMenuItem(Localiser.GetTextWithEllipsis("Main.menu.DispFields", "Set Displayed Fields"), New EventHandler(AddressOf DisplayedFields_Click))
                _configureTracksItem = New ScreenAwareMenuItem(Localiser.ConfigureMenuText, New EventHandler(AddressOf ConfigureTracks_Click))
                _playingTracksMenu.DropDownItems.AddRange(New ToolStripItem() {_showPlayingItem, _showUpcomingItem, New ToolStripSeparator(), _trackDetailsItem, _albumTracksItem, _thumbnailItem, New ToolStripSeparator(), _displayedFieldsItem, New ToolStripSeparator(), _configureTracksItem})
                _searchSeparator = New ToolStripSeparator()
                _searchItem = New CommandMenuItem(Localiser.GetText("Main.menu.ShowSear", "Search..."), MusicBee.ApplicationCommand.ViewNowPlayingTrackFinder)
                _windowSettingsMenu = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.WiSe", "Window Settings"))
                _notDockedItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.NoDo", "Not Docked"), New EventHandler(AddressOf NotDocked_Click))
                _dockTopItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.Top", "Top"), New EventHandler(AddressOf DockTop_Click))
                _dockBottomItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.Bottom", "Bottom"), New EventHandler(AddressOf DockBottom_Click))
                _alwaysOnTopItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.AlonTo", "Always on Top"), New EventHandler(AddressOf AlwaysOnTop_Click))
                ' Taskbar visibility is applied directly when floating; when docked it goes
                ' through DockChange.
                _showInTaskbarItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.ShInTa", "Show In Taskbar"), New EventHandler(Sub(sender As Object, e As EventArgs)
                                                                                                                                        SettingsHub.MiniPlayerSettings.HideTaskbar = Not SettingsHub.MiniPlayerSettings.HideTaskbar
                                                                                                                                        If SettingsHub.MiniPlayerSettings.Dock <> DockStyle.None Then
                                                                                                                                            _owner.NotifyDockChange()
                                                                                                                                            Return
                                                                                                                                        End If
                                                                                                                                        _owner.ShowInTaskbar = Not SettingsHub.MiniPlayerSettings.HideTaskbar
                                                                                                                                    End Sub))
                _lyricsItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.SLiFW", "Show Lyrics in Floating Window"), New EventHandler(Sub(sender As Object, e As EventArgs)
                                                                                                                                                   Program.WindowManager.ToggleLyricsFloating()
                                                                                                                                               End Sub))
                _windowSettingsMenu.DropDownItems.AddRange(New ToolStripItem() {_notDockedItem, _dockTopItem, _dockBottomItem, New ToolStripSeparator(), _showInTaskbarItem, _alwaysOnTopItem})
                _panelLayoutMenu.DropDownItems.AddRange(New ToolStripItem() {_narrowLayoutItem, _wideLayoutItem, _largePictureItem, New ToolStripSeparator(), _loveButtonItem, _ratingItem, _spectrumItem, New ToolStripSeparator(), _playingTracksMenu, New ToolStripSeparator(), configureItem})
                _contextMenu.SuspendLayout()
                _contextMenu.Items.AddRange(New ToolStripItem() {New ToolStripSeparator(), _lyricsItem, _panelLayoutMenu, _windowSettingsMenu, _searchSeparator, _searchItem})
                _contextMenu.ResumeLayout()
            End If
            ' Narrow and wide are read from the current setting rather than _isCompact, so the
            ' marks show the stored choice.
            _narrowLayoutItem.CheckState = If(SettingsHub.MiniPlayerSettings.IsCompactLayout(), CheckState.Indeterminate, CheckState.Unchecked)
            _wideLayoutItem.CheckState = If(Not SettingsHub.MiniPlayerSettings.IsCompactLayout(), CheckState.Indeterminate, CheckState.Unchecked)
            _largePictureItem.Enabled = SettingsHub.MiniPlayerSettings.Dock = DockStyle.None AndAlso Not _isCompact
            _largePictureItem.Checked = SettingsHub.MiniPlayerSettings.LargeArtwork AndAlso _largePictureItem.Enabled
            _spectrumItem.Visible = Not _isCompact
            _spectrumItem.Checked = SettingsHub.MiniPlayerSettings.ShowSpectrum
            _ratingItem.Checked = SettingsHub.MiniPlayerSettings.ShowRatings
            _loveButtonItem.Checked = SettingsHub.MiniPlayerSettings.ShowLastFmLove
            _lyricsItem.Checked = Settings.LyricsFloating
            _alwaysOnTopItem.Checked = SettingsHub.MiniPlayerSettings.TopMost
            _showInTaskbarItem.Checked = Not SettingsHub.MiniPlayerSettings.HideTaskbar
            _notDockedItem.CheckState = If(SettingsHub.MiniPlayerSettings.Dock = DockStyle.None, CheckState.Indeterminate, CheckState.Unchecked)
            _dockTopItem.CheckState = If(SettingsHub.MiniPlayerSettings.Dock = DockStyle.Top, CheckState.Indeterminate, CheckState.Unchecked)
            _dockBottomItem.CheckState = If(SettingsHub.MiniPlayerSettings.Dock = DockStyle.Bottom, CheckState.Indeterminate, CheckState.Unchecked)
            _showPlayingItem.CheckState = If(Not SettingsHub.MiniPlayerSettings.ShowUpcomingTracks, CheckState.Indeterminate, CheckState.Unchecked)
            _showUpcomingItem.CheckState = If(SettingsHub.MiniPlayerSettings.ShowUpcomingTracks, CheckState.Indeterminate, CheckState.Unchecked)
            _trackDetailsItem.CheckState = If(SettingsHub.MiniPlayerSettings.PlaylistType = ThumbnailMode.TrackDetail, CheckState.Indeterminate, CheckState.Unchecked)
            _albumTracksItem.CheckState = If(SettingsHub.MiniPlayerSettings.PlaylistType = ThumbnailMode.SmallAlbumAndTracks, CheckState.Indeterminate, CheckState.Unchecked)
            _thumbnailItem.CheckState = If(SettingsHub.MiniPlayerSettings.PlaylistType = ThumbnailMode.Thumbnail, CheckState.Indeterminate, CheckState.Unchecked)
            _displayedFieldsItem.Enabled = Not (SettingsHub.MiniPlayerSettings.PlaylistType = ThumbnailMode.Thumbnail)
            _searchSeparator.Visible = _owner.nowPlayingPanel IsNot Nothing
            _searchItem.Visible = _owner.nowPlayingPanel IsNot Nothing
            _searchItem.Checked = _owner.nowPlayingPanel IsNot Nothing AndAlso _owner.nowPlayingPanel.IsOverlayOpen()
            _contextMenu.Show(Me, menuLocation)
        End Sub

        ''' <summary>
        ''' Narrow and wide are stored separately for floating and docked use, so each keeps its own
        ''' choice. The change goes through DockChange because the compact flag is fixed at
        ''' construction.
        ''' </summary>
        Private Sub NarrowLayout_Click(sender As Object, e As EventArgs)
            If SettingsHub.MiniPlayerSettings.Dock = DockStyle.None Then
                SettingsHub.MiniPlayerSettings.ModernLayout = False
            Else
                SettingsHub.MiniPlayerSettings.WideWhenDocked = False
            End If
            _owner.NotifyDockChange()
        End Sub

        Private Sub WideLayout_Click(sender As Object, e As EventArgs)
            If SettingsHub.MiniPlayerSettings.Dock = DockStyle.None Then
                SettingsHub.MiniPlayerSettings.ModernLayout = True
            Else
                SettingsHub.MiniPlayerSettings.WideWhenDocked = True
            End If
            _owner.NotifyDockChange()
        End Sub

        Private Sub LargePicture_Click(sender As Object, e As EventArgs)
            SettingsHub.MiniPlayerSettings.LargeArtwork = Not SettingsHub.MiniPlayerSettings.LargeArtwork
            _owner.NotifyDockChange()
        End Sub

        ''' <summary>
        ''' In the large layout the spectrum changes the panel height, so the change goes through
        ''' DockChange; otherwise an in-place relayout is enough.
        ''' </summary>
        Private Sub Spectrum_Click(sender As Object, e As EventArgs)
            SettingsHub.MiniPlayerSettings.ShowSpectrum = Not SettingsHub.MiniPlayerSettings.ShowSpectrum
            If _isLargeArtwork Then
                _owner.NotifyDockChange()
                Return
            End If
            RefreshLayout()
        End Sub

        Private Sub AlwaysOnTop_Click(sender As Object, e As EventArgs)
            SettingsHub.MiniPlayerSettings.TopMost = Not SettingsHub.MiniPlayerSettings.TopMost
            _owner.NotifyDockChange()
        End Sub

        ''' <summary>
        ''' The controls collapse when undocking and expand when docking, before the dock style is
        ''' stored and DockChange is raised.
        ''' </summary>
        Private Sub NotDocked_Click(sender As Object, e As EventArgs)
            SetDockedState(False)
            _owner.SetDockStyleCore(DockStyle.None)
        End Sub

        Private Sub DockTop_Click(sender As Object, e As EventArgs)
            SetDockedState(True)
            _owner.SetDockStyleCore(DockStyle.Top)
        End Sub

        Private Sub DockBottom_Click(sender As Object, e As EventArgs)
            SetDockedState(True)
            _owner.SetDockStyleCore(DockStyle.Bottom)
        End Sub

        ''' <summary>
        ''' Opens the layout dialog modally, at the owner's topmost level. Changes arrive through
        ''' LayoutForm_Changed while it is open.
        ''' </summary>
        Private Sub ConfigureLayout_Click(sender As Object, e As EventArgs)
            Using layoutForm As New MiniPlayerLayoutForm()
                layoutForm.TopMost = _owner.TopMost
                layoutForm.AddLayoutChanged(New EventHandler(AddressOf LayoutForm_Changed))
                layoutForm.ShowModal(Me)
            End Using
        End Sub

        ''' <summary>
        ''' Rebuilds through DockChange when the compact or large artwork setting no longer matches
        ''' this panel's fixed flags; otherwise opacity and layout are applied in place.
        ''' </summary>
        Private Sub LayoutForm_Changed(sender As Object, e As EventArgs)
            If SettingsHub.MiniPlayerSettings.IsCompactLayout() <> _isCompact OrElse SettingsHub.MiniPlayerSettings.LargeArtwork <> _isLargeArtwork Then
                _owner.NotifyDockChange()
                Return
            End If
            _owner.Opacity = 1 - SettingsHub.MiniPlayerSettings.Opacity
            RefreshLayout()
        End Sub

        ''' <summary>
        ''' Stores a different playlist type and recreates the now playing panel; choosing the
        ''' current type does nothing.
        ''' </summary>
        Private Sub SetPlaylistType(mode As ThumbnailMode)
            If mode <> SettingsHub.MiniPlayerSettings.PlaylistType Then
                SettingsHub.MiniPlayerSettings.PlaylistType = mode
                RefreshNowPlayingPanel()
            End If
        End Sub

        ''' <summary>
        ''' Recreates the panel by hiding and showing it, and only if it is already open.
        ''' </summary>
        Private Sub RefreshNowPlayingPanel()
            If _owner.nowPlayingPanel IsNot Nothing Then
                _owner.ShowNowPlayingPanel(False)
                _owner.ShowNowPlayingPanel(True)
            End If
        End Sub

        ''' <summary>
        ''' Unlike SetPlaylistType, this and ShowUpcoming_Click recreate the panel even when the
        ''' value does not change.
        ''' </summary>
        Private Sub ShowPlaying_Click(sender As Object, e As EventArgs)
            SettingsHub.MiniPlayerSettings.ShowUpcomingTracks = False
            RefreshNowPlayingPanel()
        End Sub

        Private Sub ShowUpcoming_Click(sender As Object, e As EventArgs)
            SettingsHub.MiniPlayerSettings.ShowUpcomingTracks = True
            RefreshNowPlayingPanel()
        End Sub

        Private Sub AlbumTracks_Click(sender As Object, e As EventArgs)
            SetPlaylistType(ThumbnailMode.SmallAlbumAndTracks)
        End Sub

        Private Sub Thumbnails_Click(sender As Object, e As EventArgs)
            SetPlaylistType(ThumbnailMode.Thumbnail)
        End Sub

        Private Sub ConfigureTracks_Click(sender As Object, e As EventArgs)
            ' Opens the layout editor for the current playlist type; every change it reports
            ' recreates the now playing panel.
            Using editor As New LayoutEditorForm(Program.DefaultLocation, -1, ContentLayoutKey.FromLegacy(SettingsHub.MiniPlayerSettings.PlaylistType), False)
                Dim handler As New EventHandler(Sub(s As Object, args As EventArgs) RefreshNowPlayingPanel())
                editor.AddChangedHandler(handler)
                editor.ShowDialog(Me)
            End Using
        End Sub

        ''' <summary>
        ''' Offers two fields given by tag code plus all display tags, with a fixed set of defaults.
        ''' The add, remove and move callbacks each edit the now playing window's columns, recreate
        ''' the panel and return the new field list.
        ''' </summary>
        Private Sub DisplayedFields_Click(sender As Object, e As EventArgs)
            Dim fields As New List(Of ColumnDefinition) From {TagCache.GetTagInfo(CType(127, MusicBee.Media.TagCode)), TagCache.GetTagInfo(CType(78, MusicBee.Media.TagCode))}
            fields.AddRange(TagCache.GetTagList(TagFlags.Display, True))
            Dim mousePoint As Point = Control.MousePosition
            FieldPickerPopup.Show(Program.GetActiveForm(), mousePoint, Localiser.GetText("Main.menu.DispFields", "Set Displayed Fields"), fields, New MusicBee.Media.TagCode() {MusicBee.Media.TagCode.Album, MusicBee.Media.TagCode.AlbumArtist, MusicBee.Media.TagCode.Artist, MusicBee.Media.TagCode.DiscAndTrackNo, MusicBee.Media.TagCode.FileBitrate, MusicBee.Media.TagCode.FileDuration, MusicBee.Media.TagCode.FilePlayCount, MusicBee.Media.TagCode.Genre, MusicBee.Media.TagCode.Rating, MusicBee.Media.TagCode.Title, MusicBee.Media.TagCode.Year}, GetDisplayedFields(), New TagMapper(Function(code As MusicBee.Media.TagCode, index As Integer)
                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                            ' Index -1 appends the column; any other index
                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                            ' inserts it before that position.
                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                            If index = -1 Then
                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                SettingsHub.NowPlayingFormSettings.NowPlayingWindowSettings.Columns.Add(TagCache.GetTagInfo(code))
                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                            Else
                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                SettingsHub.NowPlayingFormSettings.NowPlayingWindowSettings.Columns.Insert(index, TagCache.GetTagInfo(code))
                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                            End If
                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                            RefreshNowPlayingPanel()
                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                            Return GetDisplayedFields()
                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                        End Function), New ColumnDeselectHandler(AddressOf RemoveField), New TagMapper2(AddressOf MoveField), Nothing)
        End Sub

        ''' <summary>
        ''' Walks backwards so that RemoveAt does not skip the next column, and removes every column
        ''' with this code.
        ''' </summary>
        Private Function RemoveField(code As MusicBee.Media.TagCode) As MusicBee.Media.TagCode()
            For index As Integer = SettingsHub.NowPlayingFormSettings.NowPlayingWindowSettings.Columns.Count - 1 To 0 Step -1
                If SettingsHub.NowPlayingFormSettings.NowPlayingWindowSettings.Columns(index).Code = code Then
                    SettingsHub.NowPlayingFormSettings.NowPlayingWindowSettings.Columns.RemoveAt(index)
                End If
            Next
            RefreshNowPlayingPanel()
            Return GetDisplayedFields()
        End Function

        ''' <summary>
        ''' Moves a column by shifting: later columns move up over it, then columns from the target
        ''' onward move down one, and the column goes into the gap. With A, B, C, D, moving D to 1
        ''' gives A, D, B, C, and moving B to 3 gives A, C, D, B. Position -1 means last. The first
        ''' column, a target of 0 and an unknown code are left alone; with duplicates the last match
        ''' moves.
        ''' </summary>
        Private Function MoveField(code As MusicBee.Media.TagCode, position As Integer) As MusicBee.Media.TagCode()
            If position = -1 Then
                position = SettingsHub.NowPlayingFormSettings.NowPlayingWindowSettings.Columns.Count - 1
            End If
            Dim index, shiftIndex, moveIndex As Integer
            Dim current As Integer = -1
            For index = 0 To SettingsHub.NowPlayingFormSettings.NowPlayingWindowSettings.Columns.Count - 1
                If SettingsHub.NowPlayingFormSettings.NowPlayingWindowSettings.Columns(index).Code = code Then
                    current = index
                End If
            Next
            If current > 0 AndAlso position > 0 Then
                Dim column As ColumnDefinition = SettingsHub.NowPlayingFormSettings.NowPlayingWindowSettings.Columns(current)
                For shiftIndex = current To SettingsHub.NowPlayingFormSettings.NowPlayingWindowSettings.Columns.Count - 2
                    SettingsHub.NowPlayingFormSettings.NowPlayingWindowSettings.Columns(shiftIndex) = SettingsHub.NowPlayingFormSettings.NowPlayingWindowSettings.Columns(shiftIndex + 1)
                Next
                For moveIndex = SettingsHub.NowPlayingFormSettings.NowPlayingWindowSettings.Columns.Count - 1 To position + 1 Step -1
                    SettingsHub.NowPlayingFormSettings.NowPlayingWindowSettings.Columns(moveIndex) = SettingsHub.NowPlayingFormSettings.NowPlayingWindowSettings.Columns(moveIndex - 1)
                Next
                SettingsHub.NowPlayingFormSettings.NowPlayingWindowSettings.Columns(position) = column
                RefreshNowPlayingPanel()
            End If
            Return GetDisplayedFields()
        End Function

        ''' <summary>
        ''' Field codes in column order, leaving out None and StatusAlert entries.
        ''' </summary>
        Private Function GetDisplayedFields() As MusicBee.Media.TagCode()
            Dim codes As New List(Of MusicBee.Media.TagCode)()
            For index As Integer = 0 To SettingsHub.NowPlayingFormSettings.NowPlayingWindowSettings.Columns.Count - 1
                Dim code As MusicBee.Media.TagCode = SettingsHub.NowPlayingFormSettings.NowPlayingWindowSettings.Columns(index).Code
                Select Case code
                    Case MusicBee.Media.TagCode.None, MusicBee.Media.TagCode.StatusAlert
                        Continue For
                End Select
                codes.Add(code)
            Next
            Return codes.ToArray()
        End Function

        Partial Friend NotInheritable Class PaintContext
            ''' <summary>
            ''' Paint arguments and panel for the buffered paint callback. The constructor accepts
            ''' Nothing and copies only the paint arguments from another context.
            ''' </summary>
            Public _paintArgs As PaintEventArgs
            Public _owner As MiniPlayerPanel

            Public Sub New(other As PaintContext)
                If other IsNot Nothing Then
                    _paintArgs = other._paintArgs
                End If
            End Sub
        End Class

    End Class

#End Region

    ''' <summary>
    ''' Parameterless handler type for DockChange.
    ''' </summary>
    Public Delegate Sub DockChangeHandler()

End Class
