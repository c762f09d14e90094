' Builds the shared player-controls surface: a fixed table of virtual elements (transport buttons,
' track text, progress bar, volume slider and popup, rating, love icon, time readouts, spectrum
' visualiser) that subclasses position and skin. The constructor creates one VirtualPanelControl
' per ElementType and subscribes to player, play-manager and keyboard events. Those handlers
' refresh cached text, enabled flags and images, then invalidate only the affected element's
' bounds on the parent. OnDrawControl paints the dynamic elements from that cached state. Mouse
' handlers turn clicks and drags into player commands. Dispose unhooks every subscription before
' releasing the owned surfaces.
#Region "Imports"
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

#End Region ' Imports

''' <summary>
''' Abstract base for player control panels. Derived panels lay out the elements and fill the
''' overridable hooks SetPanelButtonsState, SetPlayButtonsState and Initialise; this class supplies
''' the event wiring, state tracking and drawing shared by all layouts.
''' </summary>
Friend MustInherit Class PlayerControlsPanelBase
    Inherits VirtualPanel

    ''' <summary>
    ''' Identifies each element. Each value is also the index of its entry in controls and that
    ''' entry's Id, so Select Case on control.Id dispatches by element.
    ''' </summary>
    Protected Enum ElementType
        ''' <summary>
        ''' Not a real slot: the constructor starts creating controls at index 0.
        ''' </summary>
        None = -1

        Background

        PreviousTrackButton
        PlayPauseButton
        NextTrackButton
        StopTrackButton

        SpeakerIcon
        VolumeSlider
        VolumePopup
        InformationPanelLeft
        InformationPanelMiddle
        InformationPanelRight
        PlayingTrackText

        ProgressBarLeft
        ProgressBar
        ProgressBarRight

        TrackPositionOnly
        TrackDurationOnly
        TrackPositionAndDuration

        TrackLove
        TrackRating

        WaveBar
        Visualiser

        EqualiserButton
        ScrobbleButton
        RepeatButton
        ShuffleButton

        Settings
        SearchButton
        NowPlayingButton

        ''' <summary>
        ''' Upper bound used by ReDim, so the controls array holds indexes 0 to 28, one more than
        ''' the last named element.
        ''' </summary>
        MaximumElements = 28
    End Enum

#Region "Private Variables"

    ''' <summary>
    ''' Set first thing in Dispose so Player_FftDataChanged stops drawing once teardown has begun.
    ''' </summary>
    Private isDisposing As Boolean = False
    ''' <summary>
    ''' Play state captured when a progress-bar jump begins, so the jump end can resume playback
    ''' only if it was playing.
    ''' </summary>
    Private savedPlayState As Media.PlayState = Media.PlayState.Undefined
    ''' <summary>
    ''' Text of the tooltip now shown, or Nothing when hidden. It lets the tooltip code skip
    ''' redundant Show and Hide calls.
    ''' </summary>
    Private lastProgressBarToolTipText As String = Nothing

#End Region  ' Private Variables

#Region "Protected Variables"

    ''' <summary>
    ''' Tracks the shift key through KeyboardHandler_ShiftKeyChanged; it switches the play/pause
    ''' button to stop and alters the love/ban toggle.
    ''' </summary>
    Protected shiftKeyDown As Boolean
    ''' <summary>
    ''' When True, FFT updates are ignored and the visualiser keeps its last image.
    ''' </summary>
    Protected fftRenderSuspended As Boolean = False

    Protected ReadOnly progressBarToolTip As New ToolTip

    ' Track text
    Protected ReadOnly trackTextPanel As Controls.Marquee
    ''' <summary>
    ''' Colour set used to draw the volume percentage on the VolumePopup element.
    ''' </summary>
    Protected controlColors As ColorSet

    ''' <summary>
    ''' Bounds of the track text after GetAdjustedBounds and trackTextVerticalOffset are applied;
    ''' recomputed by ResetTrackTextPanel.
    ''' </summary>
    Protected trackTextBounds As Rectangle
    ''' <summary>
    ''' Extra vertical shift for the track text. It also moves the combined position/duration text
    ''' when the theme's position font size is 0.
    ''' </summary>
    Protected trackTextVerticalOffset As Integer = 0
    Protected trackTextRightMargin As Integer = 0

    Protected trackPositionFg As Color
    Protected trackPositionFont, trackPositionCustomFont, trackDetailFont As Font

    Protected trackPositionSize, trackDurationSize, trackPositionAndDurationSize As Size
    ''' <summary>
    ''' Cached position text. SetPlayPositionAndDuration repaints only when newly formatted text
    ''' differs from this.
    ''' </summary>
    Protected trackPositonText As String = "0:00"
    Protected trackPositionAlignment As ContentAlignment = ContentAlignment.MiddleRight
    Protected trackDurationText As String = "0:00"
    Protected trackDurationAlignment As ContentAlignment = ContentAlignment.MiddleLeft
    Protected trackPositionAndDurationText As String = "0:00:00"

    ''' <summary>
    ''' Love state now shown: 0 neutral, 1 loved, 2 banned. It selects the row of trackLoveIcons.
    ''' </summary>
    Protected lastLoveImageIndex As Integer = 0
    ''' <summary>
    ''' Jagged image sets: trackLoveIcons has one set per love state, speakerIcons one for unmuted
    ''' (0) and muted (1).
    ''' </summary>
    Protected trackLoveIcons, speakerIcons As Bitmap()()

    Protected ReadOnly starRatingPanel As New StarRating(parent)

    ' ProgressBar
    Protected ReadOnly progressBar As New Controls.TrackerSurface(parent)
    ''' <summary>
    ''' Width returned by the last progress-bar DrawBar call.
    ''' </summary>
    Protected progressBarLeftFillWidth As Single = 0.0F

    ' VolumeSlider
    Protected ReadOnly volumeSlider As New Controls.TrackerSurface(parent)
    ''' <summary>
    ''' Volume popup window while it is open. It is Nothing otherwise; volumePopup_FormClosed
    ''' disposes it and clears the field.
    ''' </summary>
    Protected volumePopup As Controls.PopupTracker = Nothing
    Protected volumePopupPanelColors, volumePopupButtonColors As ColorElement

    ' WaveBar visualisation
    Protected waveBar As WaveBarRenderer

    ' Ffft visualisation
    Protected Shared ReadOnly fftResourceLock As New Object
    ''' <summary>
    ''' Image of the five spectrum columns. It is created lazily by SetFftGrid, copied to the screen
    ''' and redrawn in place on each FFT update.
    ''' </summary>
    Protected Shared fftGridImage As Bitmap
    ''' <summary>
    ''' Brushes made once with the image from the current theme's spectrum colours; later theme
    ''' changes do not recolour them.
    ''' </summary>
    Private Shared defaultBarBrush As SolidBrush
    Private Shared loudBarBrush As SolidBrush
    Private Shared mediumBarBrush As SolidBrush
    Private Shared quietBarBrush As SolidBrush
    Private Shared deadBarBrush As SolidBrush

#End Region ' Protected Variables

#Region "Constructor"

    ''' <summary>
    ''' Both arguments go to the base panel. The element table must exist before any event can fire,
    ''' so it is built before the handlers are attached.
    ''' </summary>
    Public Sub New(Optional ByVal parent As Control = Nothing,
                   Optional ByVal type As ControlClassId = ControlClassId.Control)
        MyBase.New(parent, type)

        ' ReDim to MaximumElements gives 29 slots. Each gets a control whose Id equals its index,
        ' which keeps ElementType and array position in step.
        ReDim controls(ElementType.MaximumElements)
        For index As Integer = 0 To controls.Length - 1
            Dim panelControl As New VirtualPanelControl
            panelControl.Id = index
            controls(index) = panelControl
        Next
        ' The volume slider entry is flagged as decoration in the base panel.
        controls(ElementType.VolumeSlider).Decoration = True

        ' Track information
        progressBar.AllowFractions = True
        trackTextPanel = New Controls.Marquee(parent)
        ' Text scrolls only when scrolling is enabled in the main player configuration and
        ' playback has begun. The same expression is re-evaluated on refresh and on each
        ' play-state change.
        trackTextPanel.Active = (PanelConfiguration.MainPlayer.TextScroll AndAlso Media.Player.PlayHasStarted)

        ' Star colours come from the current theme: ForeColor for filled stars, ForeColor2 for the
        ' lowlight.
        starRatingPanel.Colors.ForeColor = CurrentTheme.Colors.Player.StarRating.Default.ForeColor
        starRatingPanel.Colors.ForeColor2 = CurrentTheme.Colors.Player.StarRating.Lowlight.ForeColor

        ' The three progress-bar events run in order for one seek: BeforeButtonJump may cancel and
        ' pauses audio, ValueChanged seeks, AfterButtonJump finalises and resumes.
        AddHandler progressBar.BeforeButtonJump, AddressOf progressBar_BeforeButtonJump
        AddHandler progressBar.ValueChanged, AddressOf progressBar_ValueChanged
        AddHandler progressBar.AfterButtonJump, AddressOf progressBar_AfterButtonJump

        AddHandler volumeSlider.ValueChanged, AddressOf volumeSlider_ValueChanged

        AddHandler starRatingPanel.ValueChanged, AddressOf starRatingPanel_ValueChanged

        ' Each subscription here has a matching RemoveHandler in Dispose; a handler added here
        ' without removal there would keep running after the panel is gone.
        AddHandler Media.PlayManager.Ready, AddressOf PlayManager_Ready
        AddHandler Media.PlayManager.PlaylistChanged, AddressOf PlayManager_PlaylistChanged
        AddHandler Media.PlayManager.PlayStateChanged, AddressOf PlayManager_PlayStateChanged
        AddHandler Media.PlayManager.PlayStarted, AddressOf PlayManager_PlayStarted
        AddHandler Media.PlayManager.StreamMetadataChanged, AddressOf PlayManager_StreamMetadataChanged
        AddHandler Media.PlayManager.AutoDj.Starting, AddressOf PlayManager_AutoDj_Starting
        AddHandler Media.PlayManager.AutoDj.Stopped, AddressOf PlayManager_AutoDj_Stopped
        AddHandler Media.PlayManager.ShuffleEnabledChanged, AddressOf PlayManager_ShuffleEnabledChanged
        AddHandler Media.PlayManager.RepeatModeChanged, AddressOf PlayManager_RepeatModeChanged
        AddHandler Media.PlayManager.ScrobbleStatusChanged, AddressOf PlayManager_ScrobbleStatusChanged

        AddHandler Media.Player.BufferingStart, AddressOf Player_BufferingStart
        AddHandler Media.Player.BufferingEnd, AddressOf Player_BufferingEnd
        AddHandler Media.Player.PositionChanged, AddressOf Player_PositionChanged
        AddHandler Media.Player.VolumeMuteChanged, AddressOf Player_VolumeMuteChanged
        AddHandler Media.Player.VolumeLevelChanged, AddressOf Player_VolumeLevelChanged
        AddHandler Media.Player.EqualiserEnableChanged, AddressOf Player_EqualiserEnableChanged
        AddHandler Media.Player.FftDataChanged, AddressOf Player_FftDataChanged

        AddHandler KeyboardHandler.ShiftKeyChanged, AddressOf KeyboardHandler_ShiftKeyChanged
    End Sub

#End Region ' Constructor

#Region "Members: General Functions"

    ''' <summary>
    ''' Raising isDisposing before unhooking makes any FFT callback that is already running bail
    ''' out, and it does so inside a Try so drawing errors are swallowed.
    ''' </summary>
    Public Overrides Sub Dispose()
        isDisposing = True
        RemoveHandler Media.PlayManager.Ready, AddressOf PlayManager_Ready
        RemoveHandler Media.PlayManager.PlaylistChanged, AddressOf PlayManager_PlaylistChanged
        RemoveHandler Media.PlayManager.PlayStateChanged, AddressOf PlayManager_PlayStateChanged
        RemoveHandler Media.PlayManager.PlayStarted, AddressOf PlayManager_PlayStarted
        RemoveHandler Media.PlayManager.StreamMetadataChanged, AddressOf PlayManager_StreamMetadataChanged
        RemoveHandler Media.PlayManager.AutoDj.Starting, AddressOf PlayManager_AutoDj_Starting
        RemoveHandler Media.PlayManager.AutoDj.Stopped, AddressOf PlayManager_AutoDj_Stopped
        RemoveHandler Media.PlayManager.ShuffleEnabledChanged, AddressOf PlayManager_ShuffleEnabledChanged
        RemoveHandler Media.PlayManager.RepeatModeChanged, AddressOf PlayManager_RepeatModeChanged
        RemoveHandler Media.PlayManager.ScrobbleStatusChanged, AddressOf PlayManager_ScrobbleStatusChanged

        RemoveHandler Media.Player.BufferingStart, AddressOf Player_BufferingStart
        RemoveHandler Media.Player.BufferingEnd, AddressOf Player_BufferingEnd
        RemoveHandler Media.Player.PositionChanged, AddressOf Player_PositionChanged
        RemoveHandler Media.Player.VolumeMuteChanged, AddressOf Player_VolumeMuteChanged
        RemoveHandler Media.Player.VolumeLevelChanged, AddressOf Player_VolumeLevelChanged
        RemoveHandler Media.Player.EqualiserEnableChanged, AddressOf Player_EqualiserEnableChanged
        RemoveHandler Media.Player.FftDataChanged, AddressOf Player_FftDataChanged

        RemoveHandler KeyboardHandler.ShiftKeyChanged, AddressOf KeyboardHandler_ShiftKeyChanged

        ' The wave bar and volume popup are optional and may be Nothing; the other surfaces are
        ' always created and are released unconditionally.
        If waveBar IsNot Nothing Then waveBar.Dispose()
        volumeSlider.Dispose()
        If volumePopup IsNot Nothing Then volumePopup.Dispose()
        trackTextPanel.Dispose()
        progressBar.Dispose()
        progressBarToolTip.Dispose()
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Empty hook for derived panels to run setup after construction.
    ''' </summary>
    Public Overridable Sub Initialise()
    End Sub

    ''' <summary>
    ''' Re-targets the panel and the three TrackerSurface/StarRating surfaces that draw onto and
    ''' invalidate the parent.
    ''' </summary>
    Public Overrides Sub SetParent(ByVal parent As Control)
        Me.parent = parent
        starRatingPanel.SetParent(parent)
        progressBar.SetParent(parent)
        volumeSlider.SetParent(parent)
    End Sub

    ''' <summary>
    ''' Layout is redone only once the parent has a window handle, since RefitControls reads bounds
    ''' and draws on the parent.
    ''' </summary>
    Public Sub OnLayoutSizeChanged()
        If parent.IsHandleCreated Then RefitControls()
    End Sub

    ''' <summary>
    ''' After the base class recomputes element bounds, the owned surfaces are copied onto them. The
    ''' slider is re-synced to the current player volume so it matches the new geometry.
    ''' </summary>
    Protected Overrides Sub RefitControls()
        MyBase.RefitControls()

        ResetTrackTextPanel(False)

        volumeSlider.Bounds = controls(ElementType.VolumeSlider).Bounds
        volumeSlider.Value = Media.Player.Volume
        progressBar.Bounds = controls(ElementType.ProgressBar).Bounds
        starRatingPanel.Bounds = controls(ElementType.TrackRating).Bounds
    End Sub

    ''' <summary>
    ''' The gap passed to the marquee is 1 pixel by default. If the middle information-panel fill is
    ''' a texture brush, the gap is that texture's image width, which keeps the text clear of the
    ''' skin's separator artwork.
    ''' </summary>
    Protected Sub ResetTrackTextPanel(ByVal forceRefresh As Boolean)
        trackTextBounds = GetAdjustedBounds(controls(ElementType.PlayingTrackText).Bounds)
        With trackTextBounds
            .Y += trackTextVerticalOffset
        End With
        Dim vGap As Integer = 1
        Dim infoTextBrush As TextureBrush = TryCast(controls(ElementType.InformationPanelMiddle).FillBrush, TextureBrush)
        If infoTextBrush IsNot Nothing Then vGap = infoTextBrush.Image.Width

        ' The marquee receives the panel background bitmap and bounds, presumably so it can paint
        ' its own backdrop behind scrolling text; forceRefresh is passed straight through.
        trackTextPanel.RefitControls(background.GdiBitmap, Me.Bounds, trackTextBounds,
                                          trackTextRightMargin, vGap, forceRefresh)
    End Sub

    Protected Overrides Sub OnDrawControl(ByVal e As PaintEventArgs,
                                          ByVal control As VirtualPanelControl)
        Select Case control.Id
            Case ElementType.PlayingTrackText
                If trackTextPanel.BackgroundType <> Global.MusicBee.Controls.MarqueeBackgroundType.Custom Then
                    ' only draw the information text here if it has not been done in OnPreRenderBackground
                    trackTextPanel.DrawText(e.Graphics, Nothing)
                End If
            Case ElementType.ProgressBar
                ' Single.MinValue is passed through to DrawBar; the returned fill width is cached
                ' in progressBarLeftFillWidth.
                progressBarLeftFillWidth = progressBar.DrawBar(e.Graphics, Nothing, Single.MinValue)
            Case ElementType.WaveBar
                waveBar.OnPaint(e)
            Case ElementType.VolumeSlider
                volumeSlider.DrawBar(e.Graphics, Nothing, Single.MinValue)
            Case ElementType.VolumePopup
                ' Volume is shown as a whole percentage; a player volume of 0.75 draws "75".
                controlColors.Default.DrawText(e.Graphics, CInt(Media.Player.Volume * 100).ToString(), Fonts.Small2, control.Bounds, _
                                               ContentAlignment.MiddleLeft, TextPaddingStyle.Standard, TextTrimStyle.Clip, 1)
            Case ElementType.TrackRating
                starRatingPanel.DrawStars(e.Graphics, True)
            Case ElementType.TrackPositionOnly
                TextRendering.DrawText(e.Graphics, trackPositonText, trackPositionFont, trackPositionFg, control.Bounds, trackPositionAlignment, TextPaddingStyle.None, TextTrimStyle.Clip)
            Case ElementType.TrackDurationOnly
                TextRendering.DrawText(e.Graphics, trackDurationText, trackPositionFont, trackPositionFg, control.Bounds, trackDurationAlignment, TextPaddingStyle.Standard, TextTrimStyle.Clip)
            Case ElementType.TrackPositionAndDuration
                Dim textBounds As Rectangle = control.Bounds
                ' The vertical offset applies only when the theme sets no dedicated position font
                ' size. SetPlayPositionAndDuration applies the same rule to its invalidation
                ' rectangle, so the two must change together.
                If CurrentTheme.TrackPositionFontSize = 0 Then
                    textBounds.Y += trackTextVerticalOffset
                End If
                TextRendering.DrawText(e.Graphics, trackPositionAndDurationText, trackPositionFont, trackPositionFg, textBounds, ContentAlignment.MiddleRight, TextPaddingStyle.Standard, TextTrimStyle.Clip)
            Case ElementType.Visualiser
                ' If the bitmap does not exist yet, it is built here from all-zero levels. FFT
                ' updates are ignored until it exists, so the first paint is what enables live
                ' updates.
                SyncLock fftResourceLock
                    If fftGridImage Is Nothing Then SetFftGrid(New Double(4) {}, New Double(4) {})
                    e.Graphics.DrawImage(fftGridImage, controls(ElementType.Visualiser).Location)
                End SyncLock
        End Select
    End Sub

#End Region  ' General Functions

#Region "Members: Player State Changed"

    ''' <summary>
    ''' Re-reads the current track into all displays and re-evaluates marquee scrolling, for callers
    ''' that change settings outside the event flow.
    ''' </summary>
    Public Sub RefreshPlayerPanel()
        SetCurrentTrackInformation(Media.Player.CurrentMedia)
        trackTextPanel.Active = (PanelConfiguration.MainPlayer.TextScroll AndAlso Media.Player.PlayHasStarted)
    End Sub

#End Region ' Player State Changed

#Region "Members: Media.Player.Player Manager Event Hooks"

    ''' <summary>
    ''' Runs when the play manager is ready. The status activity text is updated only when a wave
    ''' bar exists and the theme uses single-line track text.
    ''' </summary>
    Private Sub PlayManager_Ready()
        If Visible Then
            Dim file As Media.MediaFile = Media.Player.CurrentMedia
            SetCurrentTrackInformation(file)
            If waveBar IsNot Nothing Then
                waveBar.Load(file)
                If Not CurrentTheme.MultiLineTrackText Then _
                    MusicBeeMain.StatusActivityText = Media.PlayManager.GetTrackDisplayTitle(file)
            End If
            SetPlayButtonsState()
        End If
    End Sub

    ''' <summary>
    ''' The progress bar shows its buffering state until BufferingEnd, and the track text is
    ''' refreshed for the file being buffered.
    ''' </summary>
    Private Sub Player_BufferingStart(ByVal file As Media.MediaFile)
        If Visible Then
            progressBar.Buffering = True
            SetCurrentTrackInformation(file)
        End If
    End Sub

    Private Sub Player_BufferingEnd(ByVal file As Media.MediaFile)
        If Visible Then
            progressBar.Buffering = False
        End If
    End Sub

    ''' <summary>
    ''' Loads the new file into the wave bar and mirrors its title to the status text, following the
    ''' same rule as PlayManager_Ready.
    ''' </summary>
    Private Sub PlayManager_PlayStarted(ByVal file As Media.MediaFile)
        If Visible Then
            SetCurrentTrackInformation(file)
            If waveBar IsNot Nothing Then
                waveBar.Load(file)
                If Not CurrentTheme.MultiLineTrackText Then _
                    MusicBeeMain.StatusActivityText = Media.PlayManager.GetTrackDisplayTitle(file)
            End If
        End If
    End Sub

    Private Sub PlayManager_StreamMetadataChanged(ByVal file As Media.MediaFile)
        If Visible Then SetCurrentTrackInformation(file)
    End Sub

    ''' <summary>
    ''' Position ticks refresh only the progress bar and time texts; SetPlayPositionAndDuration
    ''' repaints nothing when the formatted text is unchanged.
    ''' </summary>
    Private Sub Player_PositionChanged()
        If Visible Then
            SetPlayPositionAndDuration(Media.Player.CurrentMedia)
        End If
    End Sub

    ''' <summary>
    ''' The StoppedTrackFollowing state leaves buttons untouched. On a full stop the progress bar is
    ''' repainted so it reflects the reset. Scroll activity is updated even when the panel is
    ''' hidden.
    ''' </summary>
    Private Sub PlayManager_PlayStateChanged(ByVal oldState As Media.PlayState, _
                                             ByVal newState As Media.PlayState)
        If Visible AndAlso newState <> Media.PlayState.StoppedTrackFollowing Then
            SetPanelButtonsState()
            If newState = Media.PlayState.Stopped Then _
                parent.Invalidate(progressBar.Bounds)
        End If
        trackTextPanel.Active = (PanelConfiguration.MainPlayer.TextScroll AndAlso Media.Player.PlayHasStarted)
    End Sub

    Private Sub PlayManager_PlaylistChanged(ByVal disableGotoPlayingTrack As Boolean)
        If Visible Then SetPlayButtonsState()
    End Sub

    ''' <summary>
    ''' Shuffle, AutoDj start and AutoDj stop all affect the shuffle button, so each repaints it
    ''' after SetPanelButtonsState updates its image.
    ''' </summary>
    Private Sub PlayManager_ShuffleEnabledChanged()
        If Visible Then
            SetPanelButtonsState()
            parent.Invalidate(controls(ElementType.ShuffleButton).Bounds)
        End If
    End Sub

    Private Sub PlayManager_AutoDj_Starting()
        If Visible Then
            SetPanelButtonsState()
            parent.Invalidate(controls(ElementType.ShuffleButton).Bounds)
        End If
    End Sub

    Private Sub PlayManager_AutoDj_Stopped(ByVal reason As Media.AutoDjStopReason)
        If Visible Then
            SetPanelButtonsState()
            parent.Invalidate(controls(ElementType.ShuffleButton).Bounds)
        End If
    End Sub

    Private Sub PlayManager_RepeatModeChanged()
        If Visible Then
            SetPanelButtonsState()
            parent.Invalidate(controls(ElementType.RepeatButton).Bounds)
        End If
    End Sub

    Private Sub PlayManager_ScrobbleStatusChanged()
        If Visible Then
            SetPanelButtonsState()
            parent.Invalidate(controls(ElementType.ScrobbleButton).Bounds)
        End If
    End Sub

#End Region ' Media.Player.Player Manager Event Hooks

#Region "Members: Player Controls"

    ''' <summary>
    ''' Enabled flags are only written, and the button only repainted, when the value actually
    ''' changes. This keeps frequent calls such as shift-key changes cheap.
    ''' </summary>
    Protected Overridable Sub SetPlayButtonsState()
        Dim state As Boolean = Media.PlayManager.IsAnyPriorSongs
        If state <> controls(ElementType.PreviousTrackButton).Enabled Then
            controls(ElementType.PreviousTrackButton).Enabled = state
            parent.Invalidate(controls(ElementType.PreviousTrackButton).Bounds)
        End If
        state = Media.PlayManager.IsAnyFollowingSongs
        If state <> controls(ElementType.NextTrackButton).Enabled Then
            controls(ElementType.NextTrackButton).Enabled = state
            parent.Invalidate(controls(ElementType.NextTrackButton).Bounds)
        End If
        ' The stop button's enabled flag follows whether play has started, but it is repainted
        ' only when the element is visible.
        If Media.Player.PlayHasStarted <> controls(ElementType.StopTrackButton).Enabled Then
            controls(ElementType.StopTrackButton).Enabled = Media.Player.PlayHasStarted
            If controls(ElementType.StopTrackButton).Visible Then
                parent.Invalidate(controls(ElementType.StopTrackButton).Bounds)
            End If
        End If
    End Sub

    ''' <summary>
    ''' With no file, the rating shows -1 (no rating) and the love icon resets to neutral. File
    ''' ratings are stored out of 100 and divided by 20 into stars, so a rating of 60 shows 3.
    ''' </summary>
    Protected Overridable Sub SetCurrentTrackInformation(ByVal file As Media.MediaFile)
        If controls(ElementType.PlayingTrackText).Visible Then
            trackTextPanel.SetText(Media.PlayManager.GetTrackDisplayTitle(file))
        End If

        Dim newLoveImageIndex As Integer
        If file Is Nothing Then
            newLoveImageIndex = 0
            starRatingPanel.Value = -1
        Else
            starRatingPanel.Value = file.Rating / 20
            ' The love/ban tag is "L" for loved and "B" for banned; any other value, including
            ' empty, counts as neutral.
            Select Case (file(Media.TagCode.RatingLoveBan))
                Case "L"
                    newLoveImageIndex = 1
                Case "B"
                    newLoveImageIndex = 2
                Case Else
                    newLoveImageIndex = 0
            End Select
        End If
        ' Icons are swapped and repainted only when the love state changes. Because the state
        ' starts at 0, a neutral first track causes no swap.
        If newLoveImageIndex <> lastLoveImageIndex Then
            lastLoveImageIndex = newLoveImageIndex
            If trackLoveIcons IsNot Nothing Then
                controls(ElementType.TrackLove).SourceImages = trackLoveIcons(newLoveImageIndex)
                If controls(ElementType.TrackLove).Visible Then parent.Invalidate(controls(ElementType.TrackLove).Bounds)
            End If
        End If
        SetPlayPositionAndDuration(file)
    End Sub

    ''' <summary>
    ''' Updates the progress-bar fraction and up to three time readouts from the audible position.
    ''' Each readout is repainted only when its formatted text changes.
    ''' </summary>
    Protected Sub SetPlayPositionAndDuration(ByVal file As Media.MediaFile)
        Dim trackDuration As Duration = If(file Is Nothing, Duration.Zero, file.DurationAdjusted)
        Dim position As TimePoint = Media.Player.AudiblePosition

        ' Set progress bar position
        If file Is Nothing OrElse file.IsContinuousStream OrElse trackDuration.MilliSeconds <= 0 Then
            progressBar.Value = 0.0
        Else
            progressBar.Value = position.MilliSeconds / trackDuration.MilliSeconds
        End If

        ' Set track position text
        If controls(ElementType.TrackPositionOnly).Visible Then
            ' The position element shows remaining time only when there is no separate duration
            ' element and the setting asks for it. Position is then replaced by duration minus
            ' position, so 30,000 of 200,000 ms displays as 170,000 ms with a leading minus.
            Dim showRemainingTime As Boolean = (Not controls(ElementType.TrackDurationOnly).Visible _
                                                AndAlso GuiSettings.ShowRemainingPlayTime)
            If showRemainingTime Then position = trackDuration.MilliSeconds - position.MilliSeconds

            Dim text As String
            If trackDuration.MilliSeconds = 0 Then
                text = "0:00"
            Else
                ' Durations from 1 second up to 5999 seconds (99:59) use the plain format. Shorter
                ' or longer ones force hours, so a 6000-second track shows an hour field.
                If trackDuration.MilliSeconds >= 1000 AndAlso trackDuration.MilliSeconds <= (5999 * 1000) Then
                    text = position.ToString(TimeFormatFlags.None)
                Else
                    text = position.ToString(TimeFormatFlags.AlwaysShowHours)
                End If
                If showRemainingTime Then text = "-" & text
            End If
            If String.CompareOrdinal(text, trackPositonText) <> 0 Then
                trackPositonText = text
                If parent IsNot Nothing Then parent.Invalidate(controls(ElementType.TrackPositionOnly).Bounds)
            End If
        End If

        ' Set track duration text
        If controls(ElementType.TrackDurationOnly).Visible Then
            Dim text As String
            If Not GuiSettings.ShowRemainingPlayTime Then
                text = trackDuration.ToString(TimeFormatFlags.None)
            Else
                ' The position is truncated to whole seconds before subtracting, so the countdown
                ' changes at second boundaries. At 61,750 ms of 180,000 ms it subtracts 61,000 and
                ' formats 119,000 ms.
                Dim roundedPosition As New TimePoint(position.MilliSeconds \ 1000 * 1000)
                text = "-" & Duration.ToString(trackDuration.MilliSeconds - roundedPosition.MilliSeconds, TimeFormatFlags.None)
            End If
            If String.CompareOrdinal(text, trackDurationText) <> 0 Then
                trackDurationText = text
                If parent IsNot Nothing Then parent.Invalidate(controls(ElementType.TrackDurationOnly).Bounds)
            End If
        End If

        ' Set track position and duration together
        If controls(ElementType.TrackPositionAndDuration).Visible Then
            ' TimePoint formats both values together, choosing elapsed or remaining from the
            ' setting.
            Dim text As String = position.ToString(trackDuration, GuiSettings.ShowRemainingPlayTime)
            If String.CompareOrdinal(text, trackPositionAndDurationText) <> 0 Then
                trackPositionAndDurationText = text
                If parent IsNot Nothing Then
                    Dim invalidBounds As Rectangle = controls(ElementType.TrackPositionAndDuration).Bounds
                    ' Applies the same vertical offset as OnDrawControl, so the repainted
                    ' rectangle covers where the text is actually drawn.
                    If CurrentTheme.TrackPositionFontSize = 0 Then
                        invalidBounds.Y += trackTextVerticalOffset
                    End If
                    parent.Invalidate(invalidBounds)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Seeking is refused when nothing is playing or the media cannot seek. Otherwise audio is
    ''' suspended during the drag only if it was playing; progressBar_AfterButtonJump reverses this
    ''' using savedPlayState.
    ''' </summary>
    Private Sub progressBar_BeforeButtonJump(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        If (Not Media.Player.PlayHasStarted) OrElse Not Media.Player.CurrentMediaIsSeekSupported Then
            e.Cancel = True
        Else
            savedPlayState = Media.Player.PlayState
            If savedPlayState = Media.PlayState.Playing Then Media.Player.SetSuspended(True)
        End If
    End Sub

    ''' <summary>
    ''' Converts the bar fraction into milliseconds of the adjusted duration: 0.25 of a 240,000 ms
    ''' track seeks to 60,000 ms. The tooltip follows the seek.
    ''' </summary>
    Private Sub progressBar_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim file As Media.MediaFile = Media.Player.CurrentMedia
        If file Is Nothing OrElse Not Media.Player.PlayHasStarted Then Exit Sub

        Dim totalMSeconds As Integer = file.DurationAdjusted.MilliSeconds
        ' A negative duration means the length is unknown, so no seek is attempted.
        If totalMSeconds < 0 Then Exit Sub

        Media.Player.SetPosition(New TimePoint(CInt(totalMSeconds * progressBar.Value)), True, False)
        ShowProgressToolTip()
    End Sub

    ''' <summary>
    ''' The tooltip shows the time under the mouse, plus the chapter title when there is one. If the
    ''' bar returns a negative value, the player's current position is shown instead. With no file,
    ''' no play or no duration the text is Nothing, which hides the tooltip.
    ''' </summary>
    Private Sub ShowProgressToolTip()
        Dim file As Media.MediaFile = Media.Player.CurrentMedia
        Dim newToolTipText As String = Nothing
        If file IsNot Nothing AndAlso Media.Player.PlayHasStarted Then
            Dim totalMSeconds As Integer = file.DurationAdjusted.MilliSeconds
            If totalMSeconds >= 0 Then
                Dim position As New TimePoint(CInt(totalMSeconds * progressBar.GetValueAt(parent.PointToClient(Control.MousePosition))))
                If position.MilliSeconds < 0 Then position = Media.Player.Position
                newToolTipText = position.ToString()
                Dim chapterTitle As String = Media.Player.GetChapterTitle(position)
                If chapterTitle IsNot Nothing Then newToolTipText &= "  -  " & chapterTitle
            End If
        End If
        ' Show and Hide run only when the text changes, so moving within the same second does not
        ' flicker the tooltip.
        If newToolTipText <> lastProgressBarToolTipText Then
            lastProgressBarToolTipText = newToolTipText
            If newToolTipText Is Nothing Then
                progressBarToolTip.Hide(parent)

            Else
                Dim mousePos As Point = Control.MousePosition
                ' For the application's own Form type, the screen point is adjusted by the form's
                ' client offset before being converted back.
                If TypeOf parent Is Controls.Form Then mousePos += DirectCast(parent, Controls.Form).PointToClientOffset
                ' The tooltip is placed below the bar. If it would cross the bottom of the
                ' screen's working area, it moves 30 scaled pixels above the cursor instead.
                If mousePos.Y + progressBar.Bounds.Height + Display.DpiScaledPx(42) > Screen.GetWorkingArea(Control.MousePosition).Bottom Then
                    mousePos.Y -= Display.DpiScaledPx(30)
                Else
                    mousePos.Y += progressBar.Bounds.Height + Display.DpiScaledPx(16)
                End If

                progressBarToolTip.Show(newToolTipText, parent, parent.PointToClient(mousePos))
            End If
        End If
    End Sub

    ''' <summary>
    ''' High-latency media receive one final seek to the released position before JumpCompleted.
    ''' Playback resumes only if it was playing when the jump began.
    ''' </summary>
    Private Sub progressBar_AfterButtonJump(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim file As Media.MediaFile = Media.Player.CurrentMedia
        If file IsNot Nothing AndAlso Media.Player.CurrentMediaIsHighLatency Then _
            Media.Player.SetPosition(New TimePoint(CInt(progressBar.Value * file.DurationAdjusted.MilliSeconds)))
        Media.Player.JumpCompleted()

        If savedPlayState = Media.PlayState.Playing Then Media.Player.SetSuspended(False)
    End Sub

    ''' <summary>
    ''' Converts stars back to the 0–100 scale (3 stars saves 60), keeps -1 for no rating, then
    ''' tells the application the rating tag changed on this file.
    ''' </summary>
    Private Sub starRatingPanel_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim file As Media.MediaFile = Media.Player.CurrentMedia
        If file IsNot Nothing Then
            Media.FileManager.SaveRating(file, If(starRatingPanel.Value < 0, -1, CInt(starRatingPanel.Value * 20)))
            MusicBeeApplication.OnNotifyFilesUpdated(New Media.MediaFile() {file}, Media.TagCode.Rating, False)
        End If
    End Sub

    ''' <summary>
    ''' Empty hook where derived panels refresh toggle-button images (shuffle, repeat, scrobble,
    ''' equaliser, speaker); the event handlers repaint those buttons after calling it.
    ''' </summary>
    Protected Overridable Sub SetPanelButtonsState()
    End Sub

    ''' <summary>
    ''' While muted, the slider is shown at 0; unmuting restores it to the real volume, which the
    ''' player keeps separately from the mute flag.
    ''' </summary>
    Private Sub Player_VolumeMuteChanged()
        SetPanelButtonsState()
        parent.Invalidate(controls(ElementType.SpeakerIcon).Bounds)

        If Media.Player.VolumeMute Then
            volumeSlider.Value = 0
        Else
            volumeSlider.Value = Media.Player.Volume
        End If
        If controls(ElementType.VolumePopup).Visible Then parent.Invalidate(controls(ElementType.VolumePopup).Bounds)
    End Sub

    Private Sub Player_VolumeLevelChanged()
        volumeSlider.Value = Media.Player.Volume
        parent.Invalidate(controls(ElementType.VolumeSlider).Bounds)
        ' The popup element is repainted only when it is visible and has width.
        If controls(ElementType.VolumePopup).Visible AndAlso controls(ElementType.VolumePopup).Width > 0 Then _
            parent.Invalidate(controls(ElementType.VolumePopup).Bounds)
    End Sub

    ''' <summary>
    ''' Dragging the slider sets the volume and always clears mute, so any user volume change is
    ''' audible.
    ''' </summary>
    Private Sub volumeSlider_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        Media.Player.Volume = volumeSlider.Value
        If Media.Player.VolumeMute Then Media.Player.VolumeMute = False
    End Sub

    Private Sub Player_EqualiserEnableChanged()
        If Visible Then
            SetPanelButtonsState()
            parent.Invalidate(controls(ElementType.EqualiserButton).Bounds)
        End If
    End Sub

    ''' <summary>
    ''' Visualiser updates are skipped when the panel or element is hidden, rendering is suspended,
    ''' disposal has begun, or the bitmap has not yet been created by a paint. The image is redrawn
    ''' under the shared lock and copied straight to the parent without invalidation. Any exception
    ''' is swallowed.
    ''' </summary>
    Private Sub Player_FftDataChanged(ByVal fftData() As Double, ByVal peakFftData() As Double)
        If (Not Visible) _
                OrElse Not controls(ElementType.Visualiser).Visible _
                OrElse fftRenderSuspended _
                OrElse isDisposing Then Exit Sub

        Try
            SyncLock fftResourceLock
                If fftGridImage Is Nothing Then Exit Sub

                SetFftGrid(fftData, peakFftData)
                Using g As Graphics = parent.CreateGraphics
                    g.DrawImage(fftGridImage, controls(ElementType.Visualiser).Location)
                End Using
            End SyncLock
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Redraws five columns of stacked LED segments. The level inputs run on a 0–100 scale where
    ''' higher values light more segments from the bottom. Segment row 0 is the top of the element.
    ''' </summary>
    Private Sub SetFftGrid(ByVal fftData() As Double, ByVal peakFftData() As Double)
        Dim controlInfo As VirtualPanelControl = controls(ElementType.Visualiser)
        Dim barHeight As Integer = Display.DpiScaledPx(2)
        Dim barPitch As Integer = barHeight + Display.DpiScaledPx(1)
        ' With scaled sizes of 2, 3, 5 and 7 pixels and a 30-pixel element, pitch is 3, barCount
        ' is 10, and the bitmap is 4×7+5 = 33 pixels wide.
        Dim barCount As Integer = controlInfo.Height \ barPitch
        Dim barWidth As Integer = Display.DpiScaledPx(5)
        Dim barXGap As Integer = barWidth + Display.DpiScaledPx(2)

        If fftGridImage Is Nothing Then
            fftGridImage = New Bitmap(4 * barXGap + barWidth, controlInfo.Height, PixelFormat.Format32bppPArgb)

            ' create gradient colouring for FFT bars
            loudBarBrush = New SolidBrush(CurrentTheme.Colors.Player.SpectrumHigh)
            mediumBarBrush = New SolidBrush(CurrentTheme.Colors.Player.SpectrumMedium)
            quietBarBrush = New SolidBrush(CurrentTheme.Colors.Player.SpectrumLow)
            deadBarBrush = New SolidBrush(CurrentTheme.Colors.Player.SpectrumDead)
            defaultBarBrush = New SolidBrush(CurrentTheme.Colors.Player.SpectrumDefault)
        End If

        Dim deadColor As SolidBrush
        ' Unlit lower segments use the dead colour when stopped or when output goes over UPnP, and
        ' the quiet colour otherwise.
        If Media.Player.PlayState = Media.PlayState.Stopped OrElse Settings.PlayerSettings.Output.Api = Media.DeviceOutputApi.Upnp Then
            deadColor = deadBarBrush
        Else
            deadColor = quietBarBrush
        End If

        ' Colour bands by row from the top. For barCount 10: loudThreshold is 3 and
        ' mediumThreshold is 3 + 7\2 + 1 = 7, so rows 0–2 are loud, rows 3–6 medium, and rows 7–9
        ' use deadColor.
        Dim loudThreshold As Integer = barCount \ 3
        Dim mediumThreshold As Integer = loudThreshold + (barCount - loudThreshold) \ 2 + 1
        Dim left As Integer = 0
        Using g As Graphics = Graphics.FromImage(fftGridImage)
            For index As Integer = 0 To 4
                ' Counts unlit rows from the top. A level of 60 with 10 rows gives
                ' CInt(39.9×10)\100 = 3, so rows 0–2 use the default brush and rows 3–9 take their
                ' band colour.
                Dim height As Integer = CInt((99.9 - fftData(index)) * barCount) \ 100
                ' Leftover pixels from the integer row count go above the first segment, so the
                ' stack sits on the bottom edge.
                Dim base As Integer = controlInfo.Height - barCount * barPitch
                For barIndex As Integer = 0 To barCount - 1
                    Dim fillBrush As Brush
                    If barIndex < height Then
                        fillBrush = defaultBarBrush
                    Else
                        Select Case barIndex
                            Case Is < loudThreshold
                                fillBrush = loudBarBrush
                            Case Is < mediumThreshold
                                fillBrush = mediumBarBrush
                            Case Else
                                fillBrush = deadColor
                        End Select
                    End If
                    g.FillRectangle(fillBrush, left, base + barIndex * barPitch, barWidth, barHeight)
                Next barIndex

                ' The peak is a pixel offset from the top. A peak of 80 with 10 rows and pitch 3
                ' gives CInt(19.9×30)\100 = 5. Since 5 Mod 3 = 2 falls in a gap row, it is moved
                ' up to 4.
                Dim peakHeight As Integer = CInt((99.9 - peakFftData(index)) * barCount * barPitch) \ 100
                If peakHeight Mod barPitch >= barHeight Then
                    ' in the stretch where two bars overlap, don't draw a peak bar since it won't be visible
                    peakHeight -= Display.DpiScaledPx(1)
                End If
                If peakHeight < 0 Then peakHeight = 0
                ' Peaks in or below the last segment row are not drawn. The rest get a one-pixel
                ' line coloured by the band it falls in; offset 4 is under 3×3 = 9, so it is loud.
                If peakHeight < (barCount - 1) * barPitch Then
                    Select Case peakHeight
                        Case Is < loudThreshold * barPitch
                            g.FillRectangle(loudBarBrush, left, base + peakHeight, barWidth, 1)
                        Case Is < mediumThreshold * barPitch
                            g.FillRectangle(mediumBarBrush, left, base + peakHeight, barWidth, 1)
                        Case Else
                            g.FillRectangle(deadColor, left, base + peakHeight, barWidth, 1)
                    End Select
                End If
                left += barXGap
            Next index
        End Using
    End Sub

    ''' <summary>
    ''' Shift changes what the play/pause and love buttons do. SetPlayButtonsState is overridable,
    ''' so derived panels can reflect shiftKeyDown there.
    ''' </summary>
    Private Sub KeyboardHandler_ShiftKeyChanged(ByVal keyDown As Boolean)
        shiftKeyDown = keyDown
        SetPlayButtonsState()
    End Sub

#End Region ' Player Controls

#Region "Members: User Interaction"

    ''' <summary>
    ''' With the left button held, moves go to both trackers, which act only when they own the drag.
    ''' With no button, only hover feedback runs: star preview and the slider knob highlight.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If e.Button <> MouseButtons.None Then
            If e.Button = MouseButtons.Left Then
                progressBar.OnMouseMove(e)
                volumeSlider.OnMouseMove(e)
            End If
        Else
            If starRatingPanel.Visible Then starRatingPanel.OnMouseMove(e.Location)
            If volumeSlider.ButtonHighlightImage IsNot Nothing Then
                Dim buttonHighlighted As Boolean = volumeSlider.ButtonBounds.Contains(e.Location)
                ' The slider area is invalidated before the highlight flag flips; both take effect
                ' together in the next paint.
                If buttonHighlighted <> volumeSlider.ButtonHighlighted Then
                    parent.Invalidate(volumeSlider.Bounds)
                    volumeSlider.ButtonHighlighted = buttonHighlighted
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hovering the progress bar or wave bar shows its position tooltip. Moving onto any other
    ''' element hides a tooltip left showing from the progress bar.
    ''' </summary>
    Protected Overrides Sub OnControlMouseMove(ByVal e As VirtualPanel.ControlMouseEventArgs)
        If e.Control.Id = ElementType.ProgressBar Then
            ShowProgressToolTip()
        ElseIf e.Control.Id = ElementType.WaveBar Then
            If waveBar IsNot Nothing Then
                waveBar.SetPositionToolTip(parent, e.Location, LayoutConfiguration.MainPlayerDock)
            End If
        Else
            If lastProgressBarToolTipText IsNot Nothing Then
                progressBarToolTip.Hide(parent)
                lastProgressBarToolTipText = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears hover state when the mouse leaves. An empty point with NotDisplayed dock hides the
    ''' wave bar's tooltip.
    ''' </summary>
    Public Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        If starRatingPanel.Visible Then starRatingPanel.OnMouseLeave()
        If waveBar IsNot Nothing Then waveBar.SetPositionToolTip(parent, Point.Empty, WindowDock.NotDisplayed)
        If lastProgressBarToolTipText IsNot Nothing Then
            progressBarToolTip.Hide(parent)
            lastProgressBarToolTipText = Nothing
        End If
    End Sub

    Protected Sub SetVolumeSliderPosition(ByVal value As Double)
        volumeSlider.Value = value
    End Sub

    ''' <summary>
    ''' Only left clicks act. Each element maps to a single command, and buttons whose image depends
    ''' on player state are repainted by the matching change event rather than here.
    ''' </summary>
    Protected Overrides Sub OnControlMouseDown(ByVal e As VirtualPanel.ControlMouseEventArgs)
        If e.Button <> MouseButtons.Left Then Exit Sub

        Select Case e.Control.Id

            Case ElementType.PreviousTrackButton
                Media.PlayManager.PlayPreviousTrack()

            Case ElementType.PlayPauseButton
                ' Shift-click turns play/pause into an immediate stop.
                If Not shiftKeyDown Then
                    Media.PlayManager.PlayPause(False)
                Else
                    Media.PlayManager.StopNow(False)
                End If

            Case ElementType.NextTrackButton
                Media.PlayManager.PlayNextTrack()

            Case ElementType.StopTrackButton
                Media.PlayManager.Stop(-1)

            Case ElementType.PlayingTrackText
                trackTextPanel.Active = Not trackTextPanel.Active

            Case ElementType.SpeakerIcon
                Media.Player.VolumeMute = Not Media.Player.VolumeMute
                ' The speaker icon swaps at once between unmuted (0) and muted (1) images instead
                ' of waiting for the mute-changed event.
                controls(ElementType.SpeakerIcon).SourceImages = speakerIcons(If(Media.Player.VolumeMute, 1, 0))
                parent.Invalidate(controls(ElementType.SpeakerIcon).Bounds)

            Case ElementType.VolumePopup
                If e.Button <> MouseButtons.Left Then Exit Select
                ' The popup opens at the element's left edge, raised from the element's vertical
                ' centre by 2 pixels plus a font-scaled height, and is sized like the volume
                ' slider. It starts at the current volume.
                Dim location As New Point(e.Control.Left, e.Control.Top + e.Control.Height \ 2 - 2 - Display.GetFontScaledHeight(7))
                volumePopup = New Controls.PopupTracker(New Rectangle(parent.PointToScreen(location), controls(ElementType.VolumeSlider).Size), volumePopupPanelColors, volumePopupButtonColors, Media.Player.Volume)
                AddHandler volumePopup.ValueChanged, AddressOf volumePopup_ValueChanged
                AddHandler volumePopup.FormClosed, AddressOf volumePopup_FormClosed
                volumePopup.Show(parent.FindForm)

            Case ElementType.TrackLove
                ' The love/ban toggle gets the opposite of shiftKeyDown as its flag, so shift
                ' changes the kind of toggle.
                MusicBeeApplication.Commands.ToggleLoveBan(New Media.MediaFile() {Media.Player.CurrentMedia}, Not shiftKeyDown)

            Case ElementType.TrackRating
                starRatingPanel.OnMouseClick(e.Location)

            ' Clicking the position text toggles remaining time only when no separate duration
            ' element exists, since only then does the position text show remaining time.
            Case ElementType.TrackPositionOnly
                If Not controls(ElementType.TrackDurationOnly).Visible Then
                    GuiSettings.ShowRemainingPlayTime = Not GuiSettings.ShowRemainingPlayTime
                End If
            Case ElementType.TrackDurationOnly, ElementType.TrackPositionAndDuration
                GuiSettings.ShowRemainingPlayTime = Not GuiSettings.ShowRemainingPlayTime

            Case ElementType.EqualiserButton
                MusicBeeApplication.DialogWindows.ToggleEqualiserWindow()

            Case ElementType.ScrobbleButton
                Media.PlayManager.Scrobbling.ToggleScrobbleStatus(False)

            Case ElementType.RepeatButton
                ' Each click advances None → All → One → None.
                Select Case Media.PlayManager.RepeatMode
                    Case RepeatMode.None
                        Media.PlayManager.RepeatMode = RepeatMode.All
                    Case RepeatMode.All
                        Media.PlayManager.RepeatMode = RepeatMode.One
                    Case RepeatMode.One
                        Media.PlayManager.RepeatMode = RepeatMode.None
                End Select

            Case ElementType.ShuffleButton
                ' When the theme puts AutoDj in the player panel and AutoDj is allowed, the play
                ' manager's combined toggle is used; otherwise the plain shuffle flag is flipped.
                If CurrentTheme.IsAutoDjInPlayerPanel AndAlso Not Settings.PlayerSettings.AutoDj.Disable Then
                    Media.PlayManager.ToggleShuffle(False)
                Else
                    Media.PlayManager.ShuffleEnabled = Not Media.PlayManager.ShuffleEnabled
                End If

            Case ElementType.ProgressBar
                progressBar.OnMouseDown(e)

            Case ElementType.WaveBar
                If waveBar IsNot Nothing Then waveBar.OnMouseDown(e)

            Case ElementType.VolumeSlider
                volumeSlider.OnMouseDown(e)

        End Select
    End Sub

    ''' <summary>
    ''' Repeat and shuffle are repainted on release, so the image reflects the mode set on
    ''' mouse-down.
    ''' </summary>
    Protected Overrides Sub OnControlMouseUp(ByVal e As VirtualPanel.ControlMouseEventArgs)
        Select Case e.Control.Id
            Case ElementType.RepeatButton, ElementType.ShuffleButton
                parent.Invalidate(e.Control.Bounds)
        End Select
    End Sub

    ''' <summary>
    ''' Release is forwarded to both trackers wherever it happens, so a drag ends even if the button
    ''' is let go outside the bar.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseUp(e)
        progressBar.OnMouseUp(e)
        volumeSlider.OnMouseUp(e)
    End Sub

    ''' <summary>
    ''' Wheel input goes to the base panel only when the pointer is inside this panel's bounds.
    ''' </summary>
    Public Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        If Bounds.Contains(e.Location) Then MyBase.OnMouseWheel(e)
    End Sub

#End Region ' User Interaction

#Region "Members: Volume Slider Popup Event Hooks"

    Private Sub volumePopup_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        If volumePopup IsNot Nothing Then Media.Player.Volume = volumePopup.Value
    End Sub

    ''' <summary>
    ''' The closed popup is disposed and the field cleared. A nonzero volume chosen in the popup
    ''' also clears mute, matching the slider's rule.
    ''' </summary>
    Private Sub volumePopup_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
        If volumePopup IsNot Nothing Then
            volumePopup.Dispose()
            volumePopup = Nothing
        End If

        If Media.Player.Volume > 0 AndAlso Media.Player.VolumeMute Then Media.Player.VolumeMute = False
        parent.Invalidate(controls(ElementType.VolumePopup).Bounds)
    End Sub

#End Region ' Volume Slider Popup Event Hooks

End Class ' PlayerControlsPanelBase
