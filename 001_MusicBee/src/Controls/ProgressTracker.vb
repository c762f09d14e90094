Imports System.Drawing.Drawing2D

Namespace Controls
    ''' <summary>
    ''' A progress bar with two 13 px round buttons to its right: pause or resume, and stop.
    ''' </summary>
    Friend NotInheritable Class ProgressTracker
        Inherits Win32Control

        ''' <summary>
        ''' Raised by OnMouseClick when a click lands on the first button. Nothing here flips
        ''' Paused, so the handler must set Paused itself for the icon to change.
        ''' </summary>
        Public Event PauseButtonClick As EventHandler
        ''' <summary>
        ''' Raised by OnMouseClick for the second button. The control's own state is left as it was.
        ''' </summary>
        Public Event StopButtonClick As EventHandler

        ''' <summary>
        ''' Child control filling the left part. Its Right edge anchors both buttons in OnPaint and
        ''' in OnMouseClick, so resizing it moves the buttons and their hit areas together.
        ''' </summary>
        Private tracker As New Tracker
        Private pausedValue As Boolean = False
        ''' <summary>
        ''' Gates both the painting and the hit testing of the buttons.
        ''' </summary>
        Private showButtonsValue As Boolean = True

        Public Sub New(bounds As Rectangle)
            MyBase.New()

            ' Paired with ResumeLayout below, so setting the bounds, sizing the tracker and adding
            ' it happen in one layout pass.
            Me.SuspendLayout()

            Me.Bounds = bounds

            ' A theme colour that has been set is used as it is; only an empty one falls back to a
            ' colour derived from the content rows.
            If Not MusicBee.Settings.CurrentTheme.Colors.Controls.ProgressBarContainer.IsEmpty Then
                BackColor = MusicBee.Settings.CurrentTheme.Colors.Controls.ProgressBarContainer
            Else
                Dim c As Color = MusicBee.Settings.CurrentTheme.Colors.Content(0).Body.AlternateRow.Default.BackColor
                ' Only red decides the direction. For example, (20,40,60) becomes (50,70,90), and
                ' (200,210,220) becomes (170,180,190).
                If c.R < 128 Then
                    BackColor = Color.FromArgb(Math.Min(c.R + 30, 255), Math.Min(c.G + 30, 255), Math.Min(c.B + 30, 255))
                Else
                    BackColor = Color.FromArgb(Math.Max(c.R - 30, 0), Math.Max(c.G - 30, 0), Math.Max(c.B - 30, 0))
                End If
            End If

            ' 38 px are kept for the buttons, which are drawn at tracker.Right + 5 and + 23, each
            ' 13 px wide, so they end 36 px past the tracker.
            tracker.Size = New Size(bounds.Width - 38, bounds.Height)

            tracker.Colors.Default = MusicBee.Settings.CurrentTheme.Colors.Controls.ProgressBar
            ' Starts in the same mode the Text setter restores when the text is cleared.
            tracker.Mode = TrackerMode.NoSlide

            TabStop = False

            Me.Controls.Add(tracker)

            Me.ResumeLayout()

            ' The tracker covers most of this control, so its leave is re-raised as this control's
            ' leave.
            AddHandler tracker.MouseLeave, AddressOf tracker_MouseLeave
        End Sub

        Public Property ShowBorders() As Boolean
            Get
                Return tracker.ShowBorders
            End Get
            Set(value As Boolean)
                ' Pure pass-through: this control keeps no border state of its own.
                tracker.ShowBorders = value
            End Set
        End Property

        Public Property ShowButtons() As Boolean
            Get
                Return showButtonsValue
            End Get
            Set(value As Boolean)
                ' Skipping equal values avoids a needless repaint. Invalidate(True) also
                ' invalidates the child tracker.
                If value = showButtonsValue Then Return
                showButtonsValue = value
                Invalidate(True)
            End Set
        End Property

        Public Property Paused() As Boolean
            Get
                Return pausedValue
            End Get
            Set(value As Boolean)
                If value = pausedValue Then Return
                ' Only the first button's icon depends on this; the tracker itself is unaffected.
                pausedValue = value
                Invalidate(True)
            End Set
        End Property

        Public Property Value() As Double
            Get
                Return tracker.Value
            End Get
            Set(ByVal v As Double)
                ' Forwarded unchanged, with no range check at this level.
                tracker.Value = v
            End Set
        End Property

        Public Property Mode() As TrackerMode
            Get
                Return tracker.Mode
            End Get
            Set(value As TrackerMode)
                ' The Text setter overwrites this whenever Text is assigned.
                tracker.Mode = value
            End Set
        End Property

        Public Overloads Property Text() As String
            Get
                Return tracker.Text
            End Get
            Set(value As String)
                ' Setting Text overrides any Mode set earlier: empty restores NoSlide, anything
                ' else switches to TextOnly.
                If String.IsNullOrEmpty(value) Then
                    Me.Mode = TrackerMode.NoSlide
                Else
                    Me.Mode = TrackerMode.TextOnly
                End If
                tracker.Text = value
            End Set
        End Property

        Public Shadows Sub SetToolTip(toolTipControl As ToolTip, caption As String)
            toolTip.SetToolTip(Me, caption)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            ' With the buttons hidden, nothing is drawn in the 38 px strip, and OnMouseClick
            ' ignores clicks there as well.
            If Not ShowButtons Then Return

            e.Graphics.SmoothingMode = SmoothingMode.HighQuality
            e.Graphics.PixelOffsetMode = PixelOffsetMode.None
            Using p As New Pen(MusicBee.Settings.CurrentTheme.Colors.Controls.ProgressBarButton.BorderColor)
                Using iconPen As New Pen(MusicBee.Settings.CurrentTheme.Colors.Controls.ProgressBarButton.ForeColor, 2)
                    Using b As New SolidBrush(MusicBee.Settings.CurrentTheme.Colors.Controls.ProgressBarButton.BackColor)
                        iconPen.StartCap = LineCap.Square
                        iconPen.EndCap = LineCap.Square
                        ' Integer division centres the 13 px circle vertically. For example,
                        ' bounds 200x20 gives a tracker 162 wide, so pt = (167, 3) and the second
                        ' circle spans x 185 to 198.
                        Dim pt As Point = New Point(tracker.Right + 5, (Height - 13) \ 2)
                        e.Graphics.FillEllipse(b, New Rectangle(pt.X, pt.Y, 13, 13))
                        e.Graphics.DrawEllipse(p, New Rectangle(pt.X, pt.Y, 13, 13))
                        ' While paused the button shows a play triangle; otherwise it shows two
                        ' pause bars.
                        If pausedValue Then
                            Using iconBrush As New SolidBrush(MusicBee.Settings.CurrentTheme.Colors.Controls.ProgressBarButton.ForeColor)
                                ' The tip covers two rows (6 and 7), so the triangle is symmetric
                                ' about y 6.5, the middle of the 13 px circle.
                                e.Graphics.FillPolygon(iconBrush, New Point() {
                                                       New Point(pt.X + 4, pt.Y + 2), New Point(pt.X + 10, pt.Y + 6), New Point(pt.X + 10, pt.Y + 7), New Point(pt.X + 4, pt.Y + 11)
                                                       })
                            End Using
                        Else
                            ' The bars are drawn without antialiasing so the 2 px lines stay
                            ' crisp. High quality is restored for the stop cross.
                            e.Graphics.SmoothingMode = SmoothingMode.None
                            ' Square caps lengthen each bar by about a pen half-width at both
                            ' ends, so the two bars at x+5 and x+9 sit roughly centred in the
                            ' circle.
                            e.Graphics.DrawLine(iconPen, pt.X + 5, pt.Y + 5, pt.X + 5, pt.Y + 10)
                            e.Graphics.DrawLine(iconPen, pt.X + 9, pt.Y + 5, pt.X + 9, pt.Y + 10)
                            e.Graphics.SmoothingMode = SmoothingMode.HighQuality
                        End If
                        ' 18 = 13 px circle width + 5 px gap, the same step OnMouseClick uses.
                        pt.X = pt.X + 18
                        e.Graphics.FillEllipse(b, New Rectangle(pt.X, pt.Y, 13, 13))
                        e.Graphics.DrawEllipse(p, New Rectangle(pt.X, pt.Y, 13, 13))
                        ' The two diagonals between offsets 4 and 9 form an X centred on the
                        ' circle.
                        e.Graphics.DrawLine(iconPen, pt.X + 4, pt.Y + 4, pt.X + 9, pt.Y + 9)
                        e.Graphics.DrawLine(iconPen, pt.X + 4, pt.Y + 9, pt.X + 9, pt.Y + 4)
                    End Using
                End Using
            End Using
            e.Graphics.SmoothingMode = SmoothingMode.None
        End Sub

        ''' <summary>
        ''' The hit test uses each circle's bounding square, so its corners count as hits. A click
        ''' anywhere else, including on the tracker, raises no event.
        ''' </summary>
        Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
            If Not ShowButtons Then Return
            ' These rectangles must match the geometry in OnPaint.
            Dim bounds As New Rectangle(tracker.Right + 5, (Height - 13) \ 2, 13, 13)
            If bounds.Contains(e.Location) Then
                RaiseEvent PauseButtonClick(Me, EventArgs.Empty)
            Else
                ' Moves the test square onto the second button, matching the 18 px step in
                ' OnPaint.
                bounds.X = bounds.X + 18
                If bounds.Contains(e.Location) Then RaiseEvent StopButtonClick(Me, EventArgs.Empty)
            End If
        End Sub

        Private Sub tracker_MouseLeave(sender As Object, e As EventArgs)
            ' Re-raises the tracker's leave as this control's own MouseLeave, so subscribers to
            ' this control hear about it.
            OnMouseLeave(e)
        End Sub
    End Class
End Namespace
