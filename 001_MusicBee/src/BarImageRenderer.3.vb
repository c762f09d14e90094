' Builds and resizes the bitmap frames and anchor regions of the player-bar panels kept in
' BarImageRenderer.LayoutPanels. ResizeBitmaps stretches or tiles the frames of panel 0 to a new
' height and rescales panel 8 for the display scale. ApplyScaledLayout does the same kind of
' rescale for panel 15, and uses _isLoadPending to remember which progress-time state its region
' offsets already reflect. BuildPanel turns player settings and the progress bar style into four
' ChannelState entries per panel, then creates the panel or replaces its regions.
' SetPanelPositions fills the first button-state entries, and ElementReader's constructor copies
' option flags from another instance.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Partial Friend NotInheritable Class BarImageRenderer

    ''' <summary>
    ''' Brings every frame of layout panel 0 to the height of its first scaled frame plus
    ''' extraHeight, then refreshes the frames of panel 8 for the display scale. With extraHeight 0
    ''' the scaled frames are put back unchanged. Otherwise each frame is rebuilt with fixed top and
    ''' bottom bands and a stretched middle, or is tiled when _columns is negative.
    ''' </summary>
    Private Shared Sub ResizeBitmaps(ByVal extraHeight%)
        Dim panel = BarImageRenderer.LayoutPanels(0)
        Dim frame = panel._scaledFrames(0)(0)
        ' The target comes from frame 0 only, so every frame ends at one height. For example, a
        ' first frame 30 high with extraHeight 4 gives 34 for all frames.
        Dim targetHeight = frame.Height + extraHeight
        For i = 0 To panel.GetFrameCount - 1
            frame = panel._scaledFrames(i)(0)
            ' Frames already at the target height are skipped, so repeating a call with the same
            ' value changes nothing.
            If panel.GetFrame(i)(0).Height <> targetHeight Then
                If extraHeight = 0 Then
                    panel.SetImageAt(i, ImageSlot.Normal, panel._scaledFrames(i)(0))
                Else
                    ' The premultiplied 32-bit ARGB format keeps the frame's transparency when the
                    ' frame is drawn onto it.
                    Dim resized As New Bitmap(frame.Width, targetHeight, PixelFormat.Format32bppPArgb)
                    ' _columns and _rows serve as the counts of rows kept unstretched at the top
                    ' and at the bottom.
                    Dim topRows = panel._columns
                    Dim bottomRows = panel._rows
                    Using g As Graphics = Graphics.FromImage(resized)
                        ' A negative top count switches to tiling: the frame is drawn again and
                        ' again downward from y = 0 until the new height is covered, and the
                        ' bitmap edge clips the last copy.
                        If topRows < 0 Then
                            Dim y = 0
                            Do
                                g.DrawImage(frame, New Point(0, y))
                                y += frame.Height
                            Loop While y < resized.Height
                        Else
                            ' The top and bottom rows are copied pixel by pixel across the full
                            ' width.
                            For x As Integer = 0 To frame.Width - 1
                                For row As Integer = 0 To topRows - 1
                                    resized.SetPixel(x, row, frame.GetPixel(x, row))
                                Next
                                For row As Integer = 0 To bottomRows - 1
                                    ' The bottom band is mapped from the frame's last rows onto
                                    ' the new bitmap's last rows, so band row 0 lands at
                                    ' resized.Height - 1.
                                    resized.SetPixel(x, resized.Height - row - 1, frame.GetPixel(x, frame.Height - row - 1))
                                Next
                            Next

                            ' Nearest-neighbour sampling stops pixels from blending while the
                            ' middle band is stretched.
                            g.InterpolationMode = InterpolationMode.NearestNeighbor
                            ' Only the middle band is stretched. For example, with frame height
                            ' 30, new height 34, top 5 and bottom 5, source rows 5 to 24 (20 rows)
                            ' fill destination rows 5 to 28 (24 rows).
                            g.DrawImage(frame, New Rectangle(0, topRows, frame.Width, resized.Height - topRows - bottomRows), New Rectangle(0, topRows, frame.Width, frame.Height - topRows - bottomRows), GraphicsUnit.Pixel)
                        End If
                    End Using
                    panel.SetImageAt(i, ImageSlot.Normal, resized)
                End If
            End If
        Next
        ' Panel 8 is refreshed on every call, whatever extraHeight is.
        panel = BarImageRenderer.LayoutPanels(8)
        For i = 0 To panel.GetFrameCount - 1
            ' Indices past the end of _scaledFrames fall back to scaled frame 0, so GetFrameCount
            ' may exceed the number of scaled frames.
            Dim image = panel._scaledFrames(If(i >= panel._scaledFrames.Length, 0, i))(0)
            ' The image is resized only when the display scale is above 1 and the image exists.
            ' For example, ScaleFactor 1.5 with panel._scaleFactor 1 turns a 20 by 20 image into
            ' 30 by 30. Otherwise the scaled frame is set as it is, even when it is Nothing.
            If DisplayScale.ScaleFactor > 1 AndAlso image IsNot Nothing Then
                image = ImageLoader.ResizeImage(image, New Size(CInt(image.Width * DisplayScale.ScaleFactor / panel._scaleFactor), CInt(image.Height * DisplayScale.ScaleFactor / panel._scaleFactor)))
            End If
            panel.SetImageAt(i, ImageSlot.Normal, image)
        Next
    End Sub
    ''' <summary>
    ''' Rescales every frame of layout panel 15 to the current display scale when frame 0's height
    ''' no longer matches. It may first enlarge the frames for the progress time. It also moves one
    ''' vertical region offset once per change in progress-time visibility.
    ''' </summary>
    Private Shared Sub ApplyScaledLayout()
        Dim panel = BarImageRenderer.LayoutPanels(15)
        ' The expected height is the scaled frame 0 height times ScaleFactor / _scaleFactor; for
        ' example, 20 at a ratio of 1.5 gives 30.
        Dim targetHeight% = CInt(panel._scaledFrames(0)(0).Height * DisplayScale.ScaleFactor / panel._scaleFactor)
        Dim showProgress = (SettingsHub.PlayerControlSettings.ShowProgressTime AndAlso SettingsHub.PlayerControlSettings.GetProgressBarType <> VisualiserStyle.Hidden)
        ' The extra progress-time height applies only when AnimationState is -1 and
        ' HasProgressBarStyle is False; the same checks guard the enlargement below.
        If BarImageRenderer.AnimationState = -1 AndAlso Not BarImageRenderer.HasProgressBarStyle Then
            If showProgress Then
                targetHeight += DisplayScale.ScaleTable(3)
            End If
        End If
        ' Everything below runs only when the height does not match, so the region shift and the
        ' _isLoadPending update also wait for a rescale.
        If panel.GetFrame(0)(0).Height <> targetHeight Then
            ' The frame arrays are copied before any SetImageAt call, so scaling starts from the
            ' earlier images. Array.Clone is shallow, so the bitmaps themselves are shared.
            Dim originals = New Bitmap(panel._scaledFrames.Length - 1)() {}
            For i = originals.Length - 1 To 0 Step -1
                originals(i) = DirectCast(panel._scaledFrames(i).Clone, Bitmap())
            Next
            If showProgress AndAlso BarImageRenderer.AnimationState = -1 AndAlso Not BarImageRenderer.HasProgressBarStyle Then
                For i = panel._scaledFrames.Length - 1 To 0 Step -1
                    Dim original = originals(i)(0)
                    If original IsNot Nothing Then
                        ' Adds 3 pixels to each side before scaling. For example, 20 by 20 becomes
                        ' 23 by 23, and at a ratio of 1.5 that gives CInt(34.5) = 34, because CInt
                        ' rounds halves to even.
                        panel.SetImageAt(i, ImageSlot.Normal, ImageLoader.ResizeImage(original, New Size(original.Width + 3, original.Height + 3)))
                    End If
                    ' The enlarged image is read back into the copy so the scaling loop starts
                    ' from it. For a missing original, the panel's current image is read back
                    ' instead.
                    originals(i)(0) = panel.GetImageAt(i, ImageSlot.Normal)
                Next
            End If
            For i = 0 To panel._scaledFrames.Length - 1
                Dim source = originals(i)(0)
                If source IsNot Nothing Then
                    ' Each frame is scaled by the same ScaleFactor / _scaleFactor ratio used in
                    ' the height check above.
                    panel.SetImageAt(i, ImageSlot.Normal, ImageLoader.ResizeImage(source, New Size(CInt(source.Width * DisplayScale.ScaleFactor / panel._scaleFactor), CInt(source.Height * DisplayScale.ScaleFactor / panel._scaleFactor))))
                End If
            Next
            ' _isLoadPending holds the progress-time state last applied to the regions, so the
            ' shift below happens once per change and not on every rescale.
            If showProgress <> BarImageRenderer._isLoadPending AndAlso BarImageRenderer.AnimationState = -1 Then
                If showProgress Then
                    ' Only one offset moves: region 1 when it is negative, otherwise region 3 when
                    ' it is positive. Showing the progress time moves that value further from zero
                    ' by ScaleTable(3), and hiding it moves it back by the same amount.
                    If panel._regions(1).Index < 0 Then
                        panel._regions(1).Index -= DisplayScale.ScaleTable(3)
                    ElseIf panel._regions(3).Index > 0 Then
                        panel._regions(3).Index += DisplayScale.ScaleTable(3)
                    End If
                Else
                    If panel._regions(1).Index < 0 Then
                        panel._regions(1).Index += DisplayScale.ScaleTable(3)
                    ElseIf panel._regions(3).Index > 0 Then
                        panel._regions(3).Index -= DisplayScale.ScaleTable(3)
                    End If
                End If
            End If
            ' The state is recorded even when AnimationState is not -1, so a change made in that
            ' state is never shifted later.
            BarImageRenderer._isLoadPending = showProgress
        End If
    End Sub
    ''' <summary>
    ''' Sets the first entries of ButtonStates, ButtonPressedStates and ButtonHoverStates. The
    ''' compact flag picks the ButtonStates offset, while the pressed-state adjustment depends on
    ''' CompactLayout and the album and title-line settings.
    ''' </summary>
    Private Shared Sub SetPanelPositions(ByVal offset%, ByVal compact As Boolean)
        ' Compact mode puts the entry ScaleTable(15) on the negative side of centre; otherwise it
        ' is ScaleTable(9) on the positive side.
        BarImageRenderer.ButtonStates(0) = New ChannelState(ChannelMode2.Center, If(compact, -DisplayScale.ScaleTable(15), DisplayScale.ScaleTable(9)), ControlId.PlayerPanel)
        BarImageRenderer.ButtonPressedStates(0) = New ChannelState(ChannelMode2.Left, DisplayScale.ScaleTable(20) + DisplayScale.ScaleHorizontal(3) - DisplayScale.ScaleTable(22), ControlId.TrackInfoPanel)
        ' With the album shown, and either a full layout or no title line, the pressed-state
        ' offset is replaced. It becomes 0 for styles other than SlimMiddle, and for SlimMiddle it
        ' grows by BaseOffset + offset - ScaleTable(10).
        If SettingsHub.PlayerControlSettings.ShowAlbum AndAlso (Not BarImageRenderer.CompactLayout OrElse Not SettingsHub.PlayerControlSettings.ShowTitleLine) Then
            If SettingsHub.PlayerControlSettings.GetProgressBarType <> VisualiserStyle.SlimMiddle Then
                BarImageRenderer.ButtonPressedStates(0).Index = 0
            Else
                BarImageRenderer.ButtonPressedStates(0).Index += BarImageRenderer.BaseOffset + offset - DisplayScale.ScaleTable(10)
            End If
        End If
        BarImageRenderer.ButtonHoverStates(0) = New ChannelState(ChannelMode2.Left, DisplayScale.ScaleTable(10), ControlId.TrackLove)
    End Sub
    ''' <summary>
    ''' Computes the four ChannelState entries of layout panel panelIndex from the progress bar
    ''' style, the display scale and the player settings, then creates that panel or replaces its
    ''' regions, and returns it. Throughout, entries 0 and 2 use Left or Center modes, and entries 1
    ''' and 3 use Top, Bottom or Middle modes.
    ''' </summary>
    Private Shared Function BuildPanel(ByVal panelIndex%, ByVal infoOffset%, ByVal textWidth%, ByVal compact As Boolean) As ButtonImages
        Dim bottomOffset As Integer

        Dim style = SettingsHub.PlayerControlSettings.GetProgressBarType()
        Dim isSlimOrWave = style = VisualiserStyle.SlimMiddle OrElse style = VisualiserStyle.WaveBar
        Dim regions = New ChannelState(3) {}
        Dim showProgress = SettingsHub.PlayerControlSettings.ShowProgressTime AndAlso style <> VisualiserStyle.Hidden
        ' Entries 2 and 3 start with no target, and cases that never assign them keep that.
        ' Indices with no case below, such as 7 or 10, get only these defaults.
        regions(2).Target = ControlId.None
        regions(3).Target = ControlId.None

        Dim anchor = ControlId.PlayerPanel

        Dim adjust = 0
        ' bottomOffset is the bottom distance shared by many panels, and any style not listed here
        ' leaves it at 0. adjust becomes 1 only for SlimMiddle, WaveBar or Hidden with the album
        ' shown.
        Select Case style
            Case VisualiserStyle.SlimAbove
                bottomOffset = DisplayScale.ScaleTable(If(SettingsHub.PlayerControlSettings.ShowAlbum, 6, 7))
                ' SlimAbove with the progress time shown adds the difference between ScaleTable(8)
                ' and ScaleTable(5).
                If showProgress Then bottomOffset += DisplayScale.ScaleTable(8) - DisplayScale.ScaleTable(5)
            Case VisualiserStyle.SlimBelow
                bottomOffset = DisplayScale.ScaleTable(If(SettingsHub.PlayerControlSettings.ShowAlbum, 2, 3))
            Case VisualiserStyle.SlimMiddle, VisualiserStyle.WaveBar, VisualiserStyle.Hidden
                If SettingsHub.PlayerControlSettings.ShowAlbum Then adjust = 1
                bottomOffset = DisplayScale.ScaleTable(4)
        End Select
        Dim textOffset%
        ' textOffset stays 0 when the album is hidden, or in a compact layout that shows the title
        ' line or uses a style other than SlimMiddle. Otherwise it starts at BaseOffset +
        ' infoOffset, then loses ScaleTable(10) for SlimMiddle and gains it for other styles.
        If Not SettingsHub.PlayerControlSettings.ShowAlbum OrElse (BarImageRenderer.CompactLayout AndAlso (SettingsHub.PlayerControlSettings.ShowTitleLine OrElse style <> VisualiserStyle.SlimMiddle)) Then
            textOffset = 0
        Else
            textOffset = BarImageRenderer.BaseOffset + infoOffset
            If style = VisualiserStyle.SlimMiddle Then
                textOffset -= DisplayScale.ScaleTable(10)
            Else
                textOffset += DisplayScale.ScaleTable(10)
            End If
        End If

        Select Case panelIndex
            Case 1
                regions(0) = New ChannelState(ChannelMode2.Left, DisplayScale.ScaleTable(If(compact, 19, 24)), ControlId.PlayerPanel)
                regions(1) = New ChannelState(ChannelMode2.Bottom, bottomOffset - adjust, ControlId.PlayerPanel)
            Case 2
                regions(0) = New ChannelState(ChannelMode2.Center, DisplayScale.ScaleTable(2), ControlId.PrevTrackButton)
                ' When DisplayConfig.Movable is set and the album or album line is shown, adjust -
                ' 1 is subtracted in place of adjust, so the offset ends one greater.
                regions(1) = New ChannelState(ChannelMode2.Bottom, bottomOffset - If(BarImageRenderer.DisplayConfig.Movable AndAlso (SettingsHub.PlayerControlSettings.ShowAlbum OrElse SettingsHub.PlayerControlSettings.ShowAlbumLine), adjust - 1, adjust), ControlId.PlayerPanel)
            Case 3
                ' At a display scale of exactly 1.25 only 1 is taken from ScaleTable(4); every
                ' other scale takes 2.
                regions(0) = New ChannelState(ChannelMode2.Center, DisplayScale.ScaleTable(4) - If(DisplayScale.ScaleFactor = 1.25, 1, 2), ControlId.PlayPauseButton)
                regions(1) = New ChannelState(ChannelMode2.Bottom, bottomOffset - adjust, ControlId.PlayerPanel)
            Case 4
                regions(0) = New ChannelState(ChannelMode2.Left, -100, ControlId.PlayerPanel)
                regions(1) = New ChannelState(ChannelMode2.Bottom, bottomOffset - 1, ControlId.PlayerPanel)
            Case 5
                ' The table index is chosen before scaling: 30 when compact, 46 otherwise.
                ' SlimMiddle then takes 2 off when the album is shown without a title line, and
                ' adds 7 otherwise; for example, compact SlimMiddle with a title line uses
                ' ScaleTable(37).
                Dim nextOffset = If(compact, 30, 46)
                If style = VisualiserStyle.SlimMiddle Then
                    If SettingsHub.PlayerControlSettings.ShowAlbum AndAlso Not SettingsHub.PlayerControlSettings.ShowTitleLine Then
                        nextOffset -= 2
                    Else
                        nextOffset += 7
                    End If
                End If

                regions(0) = New ChannelState(ChannelMode2.Center, DisplayScale.ScaleTable(nextOffset), ControlId.NextTrackButton)
                regions(1) = New ChannelState(ChannelMode2.Bottom, bottomOffset, ControlId.PlayerPanel)
            Case 6
                regions(0) = New ChannelState(ChannelMode2.Center, DisplayScale.ScaleTable(4), ControlId.Speaker)
                regions(1) = New ChannelState(ChannelMode2.Bottom, If(BarImageRenderer.DisplayConfig.Movable AndAlso Not SettingsHub.PlayerControlSettings.ShowAlbumLine, bottomOffset - 1, bottomOffset), ControlId.PlayerPanel)
                ' The same two entries also go to layout panel 7 (VolumeButton). That panel is
                ' created on first use with one empty three-slot frame set; on later calls only
                ' its regions are replaced.
                Dim volumeRegions = New ChannelState(1) {
                    regions(0),
                    regions(1)
                }
                If BarImageRenderer.LayoutPanels(7) Is Nothing Then
                    BarImageRenderer.LayoutPanels(7) = New ButtonImages(ControlId.VolumeButton, volumeRegions,
                                         New Bitmap()() {
                                             New Bitmap(2) {}
                                         }, anchor, False, 0, 0, False, False)
                Else
                    BarImageRenderer.LayoutPanels(7).SetRegions(volumeRegions)
                End If
            Case 8
                If compact Then
                    ' For example, compact SlimMiddle with the volume level shown gives 48 + 15 =
                    ' 63.
                    Dim speakerOffset = If(style = VisualiserStyle.SlimMiddle, 48, 45)
                    If SettingsHub.PlayerControlSettings.ShowVolumeLevel Then speakerOffset += 15
                    regions(0) = New ChannelState(ChannelMode2.Center, DisplayScale.ScaleTable(speakerOffset), ControlId.Speaker)
                Else
                    regions(0) = New ChannelState(ChannelMode2.Center, DisplayScale.ScaleTable(If(style = VisualiserStyle.WaveBar AndAlso SettingsHub.PlayerControlSettings.ShowAlbum, 30, If(style <> VisualiserStyle.SlimMiddle, 35, If(Not SettingsHub.PlayerControlSettings.ShowAlbum OrElse SettingsHub.PlayerControlSettings.ShowTitleLine, 42, 51)))), ControlId.VolumeSlidebar)
                End If
                ' For example, compact SlimMiddle with neither title line nor equaliser gives 40 -
                ' 5 + 20 = 55, used as -ScaleTable(55). Full layouts keep 70.
                Dim equaliserOffset = If(compact, 40, 70)
                If style = VisualiserStyle.SlimMiddle Then
                    If compact Then
                        equaliserOffset -= 5
                        If Not SettingsHub.PlayerControlSettings.ShowTitleLine AndAlso Not SettingsHub.PlayerControlSettings.ShowEqualiser Then
                            equaliserOffset += 20
                        End If
                    End If
                End If
                regions(2) = New ChannelState(ChannelMode2.Left, -DisplayScale.ScaleTable(equaliserOffset), ControlId.EqualiserButton)
                regions(1) = New ChannelState(ChannelMode2.Top, If(isSlimOrWave, 1, 0), ControlId.PlayerPanel)
                regions(3) = New ChannelState(ChannelMode2.Middle, 0, ControlId.PlayerPanel)
            Case 11
                If style = VisualiserStyle.SlimMiddle Then
                    anchor = ControlId.TrackInfoPanel

                    ' SlimMiddle anchors the panel to the track info panel and puts entry 1 above
                    ' the middle. Showing the progress time raises it further by ScaleTable(8) -
                    ' ScaleTable(5).
                    regions(1) = New ChannelState(ChannelMode2.Middle, -If(Not showProgress, DisplayScale.ScaleTable(28), DisplayScale.ScaleTable(28) + DisplayScale.ScaleTable(8) - DisplayScale.ScaleTable(5)), ControlId.PlayerPanel)
                    ' Text wider than ScaleTable(17) raises the entry by the excess plus
                    ' ScaleTable(1) - 1. Entry 3 then gets a copy of the final value.
                    If textWidth > DisplayScale.ScaleTable(17) Then regions(1).Index -= textWidth - DisplayScale.ScaleTable(17) + DisplayScale.ScaleTable(1) - 1
                    regions(3) = regions(1)
                Else
                    regions(1) = New ChannelState(ChannelMode2.Bottom, If(SettingsHub.PlayerControlSettings.ShowAlbum AndAlso style <> VisualiserStyle.WaveBar, bottomOffset, bottomOffset - 1), ControlId.PlayerPanel)
                    regions(3) = regions(1)
                End If

                ' With the rating hidden, the index is 16 for styles other than WaveBar, and 10 or
                ' 20 for WaveBar depending on compact. With the rating shown it is 90.
                regions(0) = New ChannelState(ChannelMode2.Left, DisplayScale.ScaleTable(If(Not SettingsHub.PlayerControlSettings.ShowRating, If(style <> VisualiserStyle.WaveBar, 16, If(compact, 10, 20)), 90)), ControlId.TrackRating)
                regions(2) = New ChannelState(ChannelMode2.Left, If(style = VisualiserStyle.WaveBar, If(compact, DisplayScale.ScaleTable(5), 0), -DisplayScale.ScaleTable(10)), ControlId.TrackPosition)
            Case 12
                regions(0) = New ChannelState(ChannelMode2.Left, textOffset + DisplayScale.ScaleTable(15) + DisplayScale.ScaleHorizontal(3), ControlId.TrackInfoPanel)
                If style = VisualiserStyle.SlimMiddle Then
                    anchor = ControlId.TrackInfoPanel

                    regions(1) = New ChannelState(ChannelMode2.Bottom, 0, ControlId.TrackText)
                Else
                    regions(1) = New ChannelState(ChannelMode2.Bottom, bottomOffset - 1, ControlId.PlayerPanel)
                End If
            Case 13
                regions(1) = New ChannelState(ChannelMode2.Bottom, bottomOffset - 1, ControlId.PlayerPanel)
                regions(0) = New ChannelState(ChannelMode2.Left, DisplayScale.ScaleTable(19), ControlId.TrackLove)
                If style = VisualiserStyle.SlimMiddle Then
                    anchor = ControlId.TrackInfoPanel

                    regions(1) = New ChannelState(ChannelMode2.Bottom, 0, ControlId.TrackText)
                End If
            Case 14
                ' For example, compact WaveBar gives 71 - 50 = 21, and a full layout in a style
                ' other than SlimMiddle gives 101 - 35 = 66. The result goes through ScaleValue,
                ' not ScaleTable.
                Dim buttonOffset = If(compact, 71, 101)
                If style = VisualiserStyle.WaveBar Then
                    buttonOffset -= If(compact, 50, 60)
                ElseIf style <> VisualiserStyle.SlimMiddle Then
                    buttonOffset -= If(compact, 15, 35)
                Else
                    If compact Then
                        buttonOffset -= 5
                        If Not SettingsHub.PlayerControlSettings.ShowTitleLine AndAlso Not SettingsHub.PlayerControlSettings.ShowEqualiser Then
                            buttonOffset += 20
                        End If
                    End If
                End If

                regions(0) = New ChannelState(ChannelMode2.Center, -DisplayScale.ScaleValue(buttonOffset), ControlId.EqualiserButton)
                regions(1) = New ChannelState(ChannelMode2.Bottom, 0, ControlId.TrackText)
            Case 15
                regions(0) = New ChannelState(ChannelMode2.Left, 0, ControlId.PlayerPanel)
                regions(2) = New ChannelState(ChannelMode2.Center, 0, ControlId.PlayerPanel)
                ' For SlimMiddle this value shrinks by ScaleTable(1), and entry 1 is placed that
                ' distance plus ScaleTable(4) - 1 above the middle.
                Dim progressOffset = DisplayScale.ScaleTable(If(showProgress, 8, 5))
                If style = VisualiserStyle.SlimMiddle Then
                    anchor = ControlId.TrackInfoPanel

                    progressOffset -= DisplayScale.ScaleTable(1)
                    regions(0) = New ChannelState(ChannelMode2.Left, textOffset + DisplayScale.ScaleTable(17) + DisplayScale.ScaleHorizontal(3), ControlId.TrackInfoPanel)
                    regions(2) = New ChannelState(ChannelMode2.Left, -DisplayScale.ScaleTable(If(compact, If(SettingsHub.PlayerControlSettings.ShowEqualiser OrElse SettingsHub.PlayerControlSettings.ShowTitleLine, 55, 75), 90)), ControlId.EqualiserButton)
                    regions(1) = New ChannelState(ChannelMode2.Middle, 1 - DisplayScale.ScaleTable(4) - progressOffset, ControlId.PlayerPanel)
                    regions(3) = New ChannelState(ChannelMode2.Middle, -DisplayScale.ScaleTable(4), ControlId.PlayerPanel)
                ElseIf style = VisualiserStyle.SlimAbove Then
                    regions(1) = New ChannelState(ChannelMode2.Top, 0, ControlId.PlayerPanel)
                    regions(3) = New ChannelState(ChannelMode2.Top, progressOffset - 1, ControlId.PlayerPanel)
                Else
                    regions(1) = New ChannelState(ChannelMode2.Middle, If(style = VisualiserStyle.Hidden, 0, 1 - progressOffset), ControlId.PlayerPanel)
                    regions(3) = New ChannelState(ChannelMode2.Middle, 0, ControlId.PlayerPanel)
                End If

                ' Building panel 15 also resets the shared ContentPadding to 1 on every side.
                BarImageRenderer.ContentPadding = New Padding(1, 1, 1, 1)
            Case 16
                Dim spectrumOffset%
                If compact Then
                    ' These are raw pixel values multiplied by ScaleFactor. For example, compact
                    ' with the equaliser shown, a style other than SlimMiddle and ShowLastFm off
                    ' gives 131 - 18 - 18 = 95; at ScaleFactor 1.5, CInt(142.5) rounds to even, so
                    ' the offset is -142.
                    spectrumOffset = If(SettingsHub.PlayerControlSettings.ShowEqualiser, 131, 106)
                Else
                    spectrumOffset = If(SettingsHub.PlayerControlSettings.ShowEqualiser, 200, 210)
                End If

                If style <> VisualiserStyle.SlimMiddle Then
                    spectrumOffset -= If(compact, 18, 30)
                End If
                If Not SettingsHub.PlayerControlSettings.ShowLastFm Then
                    spectrumOffset -= 18
                End If

                regions(0) = New ChannelState(ChannelMode2.Left, -CInt(spectrumOffset * DisplayScale.ScaleFactor), ControlId.Spectrum)
                regions(1) = New ChannelState(ChannelMode2.Bottom, bottomOffset, ControlId.PlayerPanel)
            Case 17
                ' With ShowLastFm off, entry 0 sits at Left 0 and entry 1 at Top 1024. With it on
                ' in compact mode, entry 1 uses -32768 in place of bottomOffset.
                If SettingsHub.PlayerControlSettings.ShowLastFm Then
                    regions(0) = New ChannelState(ChannelMode2.Center, DisplayScale.ScaleTable(If(compact, 12, 15)), ControlId.EqualiserButton)
                    regions(1) = New ChannelState(ChannelMode2.Bottom, If(compact, -32768, bottomOffset), ControlId.PlayerPanel)
                Else
                    regions(0) = New ChannelState(ChannelMode2.Left, 0, ControlId.EqualiserButton)

                    regions(1) = New ChannelState(ChannelMode2.Top, 1024, ControlId.PlayerPanel)
                End If
            Case 18
                ' Compact mode anchors to the shuffle button, and full layouts anchor to the
                ' shuffle split button.
                regions(0) = New ChannelState(ChannelMode2.Center, DisplayScale.ScaleTable(If(compact, 12, 15)), If(compact, ControlId.ShuffleButton, ControlId.ShuffleSplitButton))

                regions(1) = New ChannelState(ChannelMode2.Bottom, bottomOffset, ControlId.PlayerPanel)
            Case 19
                regions(0) = New ChannelState(ChannelMode2.Center, DisplayScale.ScaleTable(If(compact, 12, 15)), ControlId.RepeatButton)

                regions(1) = New ChannelState(ChannelMode2.Bottom, bottomOffset, ControlId.PlayerPanel)
            ' Panel 9 sets all four entries. For SlimAbove, entry 1 is anchored to the progress
            ' bar; in the default case, entry 3 is anchored to it.
            Case 9
                regions(0) = New ChannelState(ChannelMode2.Center, -DisplayScale.ScaleTable(38), ControlId.PlayerPanel)
                regions(2) = New ChannelState(ChannelMode2.Center, -DisplayScale.ScaleTable(5), ControlId.PlayerPanel)
                Select Case style
                    Case VisualiserStyle.SlimAbove
                        regions(1) = New ChannelState(ChannelMode2.Middle, DisplayScale.ScaleTable(5), ControlId.ProgressBar)
                        regions(3) = New ChannelState(ChannelMode2.Middle, -DisplayScale.ScaleTable(3), ControlId.PlayerPanel)
                    Case VisualiserStyle.SlimMiddle, VisualiserStyle.WaveBar
                        regions(1) = New ChannelState(ChannelMode2.Top, DisplayScale.ScaleTable(7), ControlId.PlayerPanel)
                        regions(3) = New ChannelState(ChannelMode2.Middle, -DisplayScale.ScaleTable(3), ControlId.PlayerPanel)
                    Case Else
                        regions(1) = New ChannelState(ChannelMode2.Top, DisplayScale.ScaleTable(7), ControlId.PlayerPanel)
                        regions(3) = New ChannelState(ChannelMode2.Top, -DisplayScale.ScaleTable(3), ControlId.ProgressBar)
                End Select
        End Select

        ' A panel is created once, with id CType(panelIndex, ControlId), one frame set of three
        ' empty slots, and the flag True for indices up to 4 or from 16 upward. Later calls only
        ' replace its regions, so its frames and flag stay as they were.
        If BarImageRenderer.LayoutPanels(panelIndex) Is Nothing Then
            BarImageRenderer.LayoutPanels(panelIndex) = New ButtonImages(CType(panelIndex, ControlId), regions,
                                  New Bitmap()() {
                                      New Bitmap(2) {}
                                  }, anchor, panelIndex <= 4 OrElse panelIndex >= 16, 0, 0, False, False)
        Else
            BarImageRenderer.LayoutPanels(panelIndex).SetRegions(regions)
        End If
        Return BarImageRenderer.LayoutPanels(panelIndex)
    End Function

    Partial Friend NotInheritable Class ElementReader
        Public OptionA As Boolean
        Public OptionB As Boolean
        Public OptionC As Boolean
        Public OptionColor As Color
        Public OptionD As Boolean
        Public OptionE As Boolean
        Public OptionF As Boolean
        Public OptionG As Boolean
        Public OptionH As Boolean
        Public OptionI As Boolean

        ''' <summary>
        ''' Copies the option fields from source, OptionExtra included. A Nothing source leaves
        ''' every field at its default: False, or Color.Empty for OptionColor.
        ''' </summary>
        Public Sub New(ByVal source As ElementReader)
            If source IsNot Nothing Then
                OptionA = source.OptionA
                OptionB = source.OptionB
                OptionC = source.OptionC
                OptionColor = source.OptionColor
                OptionD = source.OptionD
                OptionE = source.OptionE
                OptionF = source.OptionF
                OptionG = source.OptionG
                OptionH = source.OptionH
                OptionExtra = source.OptionExtra
                OptionI = source.OptionI
            End If
        End Sub
    End Class
End Class
