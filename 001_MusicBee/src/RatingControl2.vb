' Wraps a RatingControl in a tooltip-capable control. The keyboard moves the rating in half-star
' steps between 0 and 5, and the control raises RatingChanged when the value changes. The
' constructor takes theme colours from the skin, and MarkSuppressed applies them and forwards the
' inner control's change notification to RatingChanged. Mouse movement and clicks are passed to
' the inner control, while key presses are turned into ratings here. RatingRenderer paints the
' background, the stars, and either a dotted focus border or the theme border.
Imports System.ComponentModel

Friend NotInheritable Class RatingControl2
    Inherits TooltipControl

    Public Event RatingChanged As EventHandler

    ''' <summary>
    ''' Holds all rating state; Rating and GetRawRating read through to it.
    ''' </summary>
    Private ReadOnly _rating As RatingControl


    Public Sub New()
        Me._rating = New RatingControl(Me)
        Me.ShowStars = True
        Me.ShowFocusRect = False

        Me._themeSet = BarImageRenderer.SkinColors.xtr.xuk
        Me._themeSet.hac.AccentColor = BarImageRenderer.SkinColors.xtr.xux.hac.AccentColor
        Me._themeSet.hac.HoverColor = BarImageRenderer.SkinColors.xtr.xux.hac.HoverColor
        Me.ShowFocusRect = False
    End Sub

    ''' <summary>
    ''' Applies the theme to this control and the inner rating, deriving a hover colour from the
    ''' background when none is set. Keyboard changes raise RatingChanged directly in OnKeyDown,
    ''' apart from the handler wired here.
    ''' </summary>
    Public Overrides Sub MarkSuppressed()
        Me._isSuppressed = True

        Me.BackColor = Me._themeSet.hac.BackColor
        Me.ForeColor = Me._themeSet.hac.AccentColor

        If (Me._themeSet.hac.HoverColor.IsEmpty) Then
            Me._themeSet.hac.HoverColor = ColorScheme.ToLightTone(Me._themeSet.hac.BackColor)
        End If

        Me._rating.Theme = Me._themeSet.hac
        ' The inner border follows ShowStars as it stands at this call; setting ShowStars later
        ' does not update it here.
        Me._rating.HasBorder = Me.ShowStars

        Me._rating.AddChangedHandler(New EventHandler(Sub(ByVal sender As Object, ByVal e As EventArgs)
                                                          RaiseEvent RatingChanged(Me, e)
                                                      End Sub))
    End Sub

    Protected Overrides ReadOnly Property DefaultSize() As Size
        Get
            Return New Size(71, 19)
        End Get
    End Property


    <DefaultValue(True)> Public Property ShowStars As Boolean
        Get
            Return Me._showStars
        End Get
        Set(value As Boolean)
            Me._showStars = value
        End Set
    End Property
    Private _showStars As Boolean


    <DefaultValue(False)> Public Property ShowFocusRect As Boolean
        Get
            Return Me._showFocusRect
        End Get
        Set(value As Boolean)
            Me._showFocusRect = value
        End Set
    End Property
    Private _showFocusRect As Boolean


    <DefaultValue(-1.0)> Public Property Rating As Double
        Get
            Return Me._rating.GetRating()
        End Get
        Set(value As Double)
            Me._rating.SetRating(value)
        End Set
    End Property


    Public Function GetRawRating() As Integer
        ' -1 means no rating and is returned as is rather than scaled to -20. For example, 3.5
        ' stars gives 70.
        If (Me._rating.GetRating() = -1) Then Return -1

        Return CInt((Me._rating.GetRating() * 20)) ' range 0-5 -> 0 - 100
    End Function

    ''' <summary>
    ''' Repaints on focus changes only when the focus rectangle is shown, the only focus-dependent
    ''' part of RatingRenderer's drawing.
    ''' </summary>
    Protected Overrides Sub OnEnter(e As EventArgs)
        MyBase.OnEnter(e)

        If (Me.ShowFocusRect) Then Me.Invalidate()
    End Sub

    Protected Overrides Sub OnLeave(e As EventArgs)
        MyBase.OnLeave(e)

        If (Me.ShowFocusRect) Then Me.Invalidate()
    End Sub


    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)

        Me._rating.UpdateHover(e.Location)
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)

        Me._rating.ClearHover()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        ' Takes focus before base handling so later key presses reach OnKeyDown.
        Me.FocusControl()

        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)

        Me._rating.HandleClick(e.Location)
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' Arrows move half a star and are clamped to 0–5; digits set whole stars. For example,
        ' Left on an unrated control (-1) gives -1.5, which is clamped to 0, so the control
        ' becomes rated.
        Dim newRating As Double = Me._rating.GetRating()

        Select Case e.KeyCode
            Case Keys.Left, Keys.Down
                newRating -= 0.5

                If (newRating < 0) Then newRating = 0

                e.Handled = True
            Case Keys.Up, Keys.Right
                newRating += 0.5

                If (newRating > 5) Then newRating = 5

                e.Handled = True
            Case Keys.D0, Keys.NumPad0
                newRating = 0
                e.Handled = True
            Case Keys.D1, Keys.NumPad1
                newRating = 1
                e.Handled = True
            Case Keys.D2, Keys.NumPad2
                newRating = 2
                e.Handled = True
            Case Keys.D3, Keys.NumPad3
                newRating = 3
                e.Handled = True
            Case Keys.D4, Keys.NumPad4
                newRating = 4
                e.Handled = True
            Case Keys.D5, Keys.NumPad5
                newRating = 5
                e.Handled = True
        End Select


        ' Keys not handled above leave newRating equal to the current value, so nothing is set or
        ' raised. The same holds for Right at 5.
        If (newRating <> Me._rating.GetRating()) Then
            Me._rating.SetRating(newRating)
            RaiseEvent RatingChanged(Me, EventArgs.Empty)
        End If

        MyBase.OnKeyDown(e)
    End Sub

    ''' <summary>
    ''' Claims the arrow keys so they reach OnKeyDown instead of moving focus to another control.
    ''' </summary>
    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        Select Case keyData
            Case Keys.Left, Keys.Up, Keys.Right, Keys.Down
                Return True
            Case Else
                Return MyBase.IsInputKey(keyData)
        End Select
    End Function


    ''' <summary>
    ''' Draws with the owner's theme and inner rating. The theme border is drawn only when ShowStars
    ''' is set and the dotted focus border is not shown.
    ''' </summary>
    Friend NotInheritable Class RatingRenderer
        Public Area As Rectangle
        Public _owner As RatingControl2

        Friend Sub Paint(ByVal g As Graphics)
            Me._owner._themeSet.hac.FillBackground(g, Me.Area)
            Me._owner._rating.swh(g, True)

            If (Me._owner.ShowFocusRect) AndAlso (Me._owner.Focused) Then
                ControlPaint.DrawBorder(g, Me.Area, Me._owner._themeSet.hac.BlendWithBack(0.5), ButtonBorderStyle.Dotted)
                ' Returning here skips the theme border, so the two borders are never drawn
                ' together.
                Return
            End If

            If (Me._owner.ShowStars) Then
                Me._owner._themeSet.hac.DrawBorder(g, Me.Area)
            End If
        End Sub
    End Class

End Class
