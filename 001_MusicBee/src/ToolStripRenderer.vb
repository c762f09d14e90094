''' <summary>
''' A menu item that draws four clickable icons in its text area: equaliser, scrobbling, repeat, and
''' shuffle or auto-DJ. The render delegate set in the constructor builds the shared bitmaps once
''' and lays out four hit rectangles on the first paint. It then picks each icon from the current
''' player state and from whether the last pointer position lies inside that icon. The mouse
''' handlers compare the pointer against the same rectangles and repaint only icons whose hover
''' state changed. A click acts on the icon under the last stored pointer position, and some clicks
''' switch off the owner menu's AutoClose until mouse up.
''' </summary>
Friend NotInheritable Class ToolStripRenderer
    Inherits ArtworkMenuItem

    Private images() As Rectangle
    ''' <summary>
    ''' This sentinel lies inside no rectangle, so it means "nothing hovered".
    ''' </summary>
    Private lastpos As Point = New Point(Integer.MinValue, Integer.MinValue)
    ''' <summary>
    ''' The bitmaps are shared by all instances and built once, on the first paint, while eq is
    ''' still Nothing, so their tints come from that paint's text colour.
    ''' </summary>
    Private Shared eq As Bitmap = Nothing
    Private Shared equalisertrack As Bitmap = Nothing
    Private Shared equaliseron As Bitmap = Nothing
    Private Shared scrobbling As Bitmap = Nothing
    Private Shared scrobbleoff As Bitmap = Nothing
    Private Shared scrobbleoffmouseover As Bitmap = Nothing
    Private Shared repeatall As Bitmap = Nothing
    Private Shared repeatone As Bitmap = Nothing
    Private Shared repeatoff As Bitmap = Nothing
    Private Shared repeatoffmouseover As Bitmap = Nothing
    Private Shared shuffleon As Bitmap = Nothing
    Private Shared shuffleoff As Bitmap = Nothing
    Private Shared autodj As Bitmap = Nothing

    Public Sub New()
        ' The blank text gives the item a text rectangle, and the delegate below paints icons
        ' there.
        MyBase.New(Space(45))

        Me.adrt = Sub(e As ToolStripItemTextRenderEventArgs)
                      If eq Is Nothing Then
                          ' Three blend weights give three tints: 0.25 for idle icons, 0.9 for
                          ' active states and 0.4 for hover variants.
                          Dim color As Color = ColorScheme.Blend(e.TextColor, BarImageRenderer.Shell.PenPalette.xzt, 0.25)
                          Dim focusedcolor As Color = ColorScheme.Blend(e.TextColor, BarImageRenderer.Shell.PenPalette.xzt, 0.9)
                          Dim clickedcolor As Color = ColorScheme.Blend(e.TextColor, BarImageRenderer.Shell.PenPalette.xzt, 0.4)
                          eq = ArtworkIcons.CreateDotsBitmap(True, focusedcolor)
                          equalisertrack = ArtworkIcons.CreateDotsBitmap(False, color)
                          equaliseron = ArtworkIcons.CreateDotsBitmap(True, clickedcolor)
                          scrobbling = IconResources.amsr
                          scrobbleoff = ImageLoader.ezx(IconResources.amss, color)
                          ' This is tinted from the already tinted scrobbleoff, so it must be
                          ' built after that line.
                          scrobbleoffmouseover = ImageLoader.ezx(scrobbleoff, clickedcolor)
                          repeatoff = ArtworkIcons.CreateIconBitmap(color, RepeatMode.None)
                          repeatall = ArtworkIcons.CreateIconBitmap(focusedcolor, RepeatMode.All)
                          repeatone = ArtworkIcons.CreateIconBitmap(focusedcolor, RepeatMode.One)
                          repeatoffmouseover = ArtworkIcons.CreateIconBitmap(clickedcolor, RepeatMode.None)
                          autodj = ArtworkIcons.CreateVolumeBitmap(focusedcolor)
                          shuffleon = ArtworkIcons.CreateSkipBitmap(True, focusedcolor)
                          shuffleoff = ArtworkIcons.CreateSkipBitmap(False, color)
                      End If
                      Dim bounds As Rectangle = e.TextRectangle
                      If images Is Nothing Then
                          Dim size As Size = DisplayScale.ScaleExtent(New Size(18, 16))

                          ' This centres an unscaled 16-pixel icon, then lifts it by 2 pixels per
                          ' unit of scale above 1. With Y=2, Height=22 and ScaleFactor 1.5, it
                          ' gives 2 + 3 - 1 = 4; at scale 1 it gives 5.
                          Dim nudge As Integer = e.TextRectangle.Y + (e.TextRectangle.Height - 16) \ 2 - CInt((DisplayScale.ScaleFactor - 1) * 2)
                          ' The rectangles are computed once and reused for painting and hit
                          ' tests. The second rectangle sits 2 pixels lower than the others.
                          images = {New Rectangle(bounds.X + 3, nudge, size.Width, size.Height),
                                    New Rectangle(bounds.X + DisplayScale.ScaleTable(31), nudge + 2, size.Width, size.Height),
                                    New Rectangle(bounds.X + DisplayScale.ScaleTable(59), nudge, size.Width, size.Height),
                                    New Rectangle(bounds.X + DisplayScale.ScaleTable(87), nudge, size.Width, size.Height)}
                      End If
                      ' An active audio effect always shows eq, whatever the hover state.
                      ' Otherwise hovering swaps in the hover tint.
                      e.Graphics.DrawImage(If(AppSettings.AudioProcessingSettings.IsAnyEffectActive(), eq, If(images(0).Contains(lastpos), equaliseron, equalisertrack)), images(0).Location)
                      Dim img As Bitmap
                      ' When Last.fm is off, only the off icon has a hover variant. When it is on,
                      ' a state of -1 shows off, 0 shows scrobbling, and any other value shows
                      ' amst.
                      If Not AppSettings.WebLastFmSettings.Enabled Then
                          img = If(images(1).Contains(lastpos), scrobbleoffmouseover, scrobbleoff)
                      Else
                          Select Case CInt(NowPlayingQueue.ScrobbleControl._scrobbleState)
                              Case -1
                                  img = scrobbleoff
                              Case 0
                                  img = scrobbling
                              Case Else
                                  img = IconResources.amst
                          End Select
                      End If
                      e.Graphics.DrawImage(img, images(1).Location)

                      ' All and One show fixed icons. Only None reacts to hover.
                      Select Case NowPlayingQueue.GetRepeatMode()
                          Case RepeatMode.All
                              img = repeatall
                          Case RepeatMode.One
                              img = repeatone
                          Case Else
                              img = If(images(2).Contains(lastpos), repeatoffmouseover, repeatoff)
                      End Select
                      e.Graphics.DrawImage(img, images(2).Location)
                      ' An enabled auto-DJ setting or an active auto-DJ replaces the shuffle icon
                      ' entirely.
                      e.Graphics.DrawImage(If(AppSettings.AutoDjSettings.Enabled OrElse NowPlayingQueue.AutoDj.IsAutoDjActive, autodj, If(NowPlayingQueue.IsShuffling(), shuffleon, shuffleoff)), images(3).Location)
                  End Sub
    End Sub

    ''' <summary>
    ''' Before the first paint, images is Nothing and moves are ignored. Otherwise only icons the
    ''' pointer entered or left are invalidated.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(e As System.Windows.Forms.MouseEventArgs)
        If Not images Is Nothing Then
            For i = 0 To 3
                If images(i).Contains(e.Location) Then
                    If Not images(i).Contains(lastpos) Then
                        Me.Invalidate(images(i))
                    End If
                Else
                    If images(i).Contains(lastpos) Then
                        Me.Invalidate(images(i))
                    End If
                End If
            Next i
            ' This is stored after the loop because the comparisons need the previous position.
            lastpos = e.Location
        End If

    End Sub

    ''' <summary>
    ''' Repaints the icon that was hovered and resets to the sentinel so no hover tint remains.
    ''' </summary>
    Protected Overrides Sub OnMouseLeave(e As System.EventArgs)
        If Not images Is Nothing Then
            For i = 0 To 3
                If images(i).Contains(lastpos) Then
                    Me.Invalidate(images(i))
                End If
            Next i
            lastpos = New Point(Integer.MinValue, Integer.MinValue)
        End If
    End Sub

    ''' <summary>
    ''' The hit test uses lastpos from the last move, not e.Location. The first matching icon is
    ''' acted on, then the method returns.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(e As System.Windows.Forms.MouseEventArgs)
        If Not images Is Nothing Then
            For i = 0 To 3
                If images(i).Contains(lastpos) Then
                    Select Case i
                        Case 0
                            Program.CommandRouter.ExecuteCommand(ApplicationCommand.ViewEqualiser, Nothing, Nothing)
                        Case 1
                            NowPlayingQueue.ScrobbleControl.ConfigureScrobbling(False)
                        Case 2
                            ' Each click cycles None, then All, then One, then back to None.
                            Select Case NowPlayingQueue.GetRepeatMode()
                                Case RepeatMode.None
                                    NowPlayingQueue.SetRepeatMode(RepeatMode.All)
                                Case RepeatMode.All
                                    NowPlayingQueue.SetRepeatMode(RepeatMode.One)
                                Case RepeatMode.One
                                    NowPlayingQueue.SetRepeatMode(RepeatMode.None)
                            End Select
                            ' The owner must be a PlacedContextMenu or this cast throws. Switching
                            ' off AutoClose keeps the menu open after repeat and shuffle clicks.
                            ' Equaliser and scrobbling clicks leave it on.
                            DirectCast(Me.Owner, PlacedContextMenu).AutoClose = False
                        Case 3
                            NowPlayingQueue.ToggleShuffling(False)
                            DirectCast(Me.Owner, PlacedContextMenu).AutoClose = False
                    End Select
                    Me.Invalidate(images(i))
                    Return
                End If
            Next i
            ' A press within 12 pixels of the icon strip that hits no icon also keeps the menu
            ' open.
            If e.X > images(0).X - 12 AndAlso e.X < images(3).Right + 12 Then DirectCast(Me.Owner, PlacedContextMenu).AutoClose = False

        End If
    End Sub

    ''' <summary>
    ''' AutoClose is restored on every mouse up, undoing any change made on mouse down.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(e As System.Windows.Forms.MouseEventArgs)
        DirectCast(Me.Owner, PlacedContextMenu).AutoClose = True
    End Sub

End Class
