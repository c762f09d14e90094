' Draws and hit-tests a five-star rating strip inside a parent control, with half-star steps, a
' separate image for a zero rating and a hover ("hot") preview. Each instance keeps its bounds,
' per-star x offsets, committed value and hot value. Mouse handlers update the hot value and
' invalidate the parent, and a click commits a new value and raises ValueChanged. Shared overloads
' reuse one shared instance, moved to an anchor point under cacheLock, so callers can paint or
' hit-test ratings without owning an instance; star and bomb bitmaps are cached per color in
' shared dictionaries.
Imports System.Windows.Forms
Imports System.Drawing

Class StarRating
    Public Event ValueChanged As EventHandler

    Public Shared ReadOnly FixedSize As New Size(Display.DpiScaledPx(68), Display.DpiScaledPx(12))
    ''' <summary>
    ''' Shared instance behind the shared DrawStars and GetRatingAtPoint overloads; its Location and
    ''' Colors are overwritten on each call, so it is only touched while cacheLock is held.
    ''' </summary>
    Shared ReadOnly drawingSurface As New StarRating()
    Shared ReadOnly starWidth As Integer = Display.DpiScaledPx(13) - Display.DpiScaledPx(2)
    Shared ReadOnly cacheLock As New Object
    Shared ReadOnly bombCache As New Dictionary(Of Color, Bitmap)
    Shared ReadOnly starCache As New Dictionary(Of Color, Bitmap)

    ''' <summary>
    ''' Shared field initializers run before this body, so starWidth is already set when the Size
    ''' setter below computes starOffsets for the shared instance.
    ''' </summary>
    Shared Sub New()
        drawingSurface.Size = FixedSize
    End Sub

    Const maximumRating As Integer = 5
    Public ShowBorders As Boolean = False
    ''' <summary>
    ''' X offsets of each star relative to the panel's left edge, filled only by the Size setter;
    ''' they stay all zero until a size different from the current one is assigned.
    ''' </summary>
    Dim starOffsets(maximumRating - 1) As Integer
    Dim panelBounds As Rectangle
    ''' <summary>
    ''' -1 means unrated and 0 means the "bomb" rating; positive values run up to maximumRating in
    ''' half steps.
    ''' </summary>
    Dim currentRating As Double = -1
    ''' <summary>
    ''' Rating under the mouse; it equals Value whenever no hover preview is active.
    ''' </summary>
    Dim lastHotRating As Double = -1
    Public Colors As ColorElement
    Public Visible As Boolean = True
    Private parent As Control

    Public Sub New()
    End Sub

    Public Sub New(ByVal parent As Control)
        Me.parent = parent
    End Sub

    Public Sub SetParent(ByVal parent As Control)
        Me.parent = parent
    End Sub

    Public Property Bounds() As Rectangle
        Get
            Return panelBounds
        End Get
        Set(ByVal value As Rectangle)
            Me.Size = value.Size
            Me.Location = value.Location
        End Set
    End Property

    Public Property Location() As Point
        Get
            Return panelBounds.Location
        End Get
        Set(ByVal value As Point)
            If value <> panelBounds.Location Then
                ' A moved strip makes any stored hover position stale, so the hot rating is
                ' dropped; Top below does not do this.
                lastHotRating = -1
                panelBounds.Location = value
            End If
        End Set
    End Property

    Public Property Top() As Integer
        Get
            Return panelBounds.Top
        End Get
        Set(ByVal value As Integer)
            panelBounds.Y = value
        End Set
    End Property

    Public ReadOnly Property Left() As Integer
        Get
            Return panelBounds.Left
        End Get
    End Property

    Public ReadOnly Property Right() As Integer
        Get
            Return panelBounds.Right
        End Get
    End Property

    Public Property Size() As Size
        Get
            Return panelBounds.Size
        End Get
        Set(ByVal value As Size)
            ' Spare width is spread over the gaps and the left margin. For example, if DpiScaledPx
            ' returned its argument unchanged, starWidth is 11 and the stars need 65; a width of
            ' 108 leaves 43, the increment is 43 \ 20 = 2, so padding becomes 4, 35 remains, and
            ' the first offset is 17, giving offsets 17, 32, 47, 62, 77.
            If value <> panelBounds.Size Then
                panelBounds.Size = value
                Dim firstStarPadding As Integer = If(ShowBorders, 1, 0)
                Dim starPadding As Integer = Display.DpiScaledPx(2)
                Dim stars As Integer = maximumRating * (starWidth + starPadding)
                Dim leftoverWidth As Integer = panelBounds.Width - If(Not ShowBorders, stars, stars + 2)
                If leftoverWidth > 0 Then
                    Dim increment As Integer = leftoverWidth \ (maximumRating * 4)
                    starPadding += increment
                    leftoverWidth -= increment * 4
                    firstStarPadding += leftoverWidth \ 2
                End If
                starOffsets(0) = firstStarPadding
                For i As Integer = 1 To maximumRating - 1
                    starOffsets(i) = starOffsets(i - 1) + starWidth + starPadding
                Next
            End If
        End Set
    End Property

    Public Property Value() As Double
        Get
            Return currentRating
        End Get
        Set(ByVal newValue As Double)
            ' Values above 5 clamp to 5 and any negative becomes -1, while 0 is kept as the bomb
            ' rating. Setting the hot rating to the new value ends any hover preview, and the
            ' parent is invalidated only on a real change while visible.
            If newValue > maximumRating Then
                newValue = maximumRating
            ElseIf newValue < 0 Then
                newValue = -1
            End If
            If newValue <> currentRating Then
                currentRating = newValue
                lastHotRating = currentRating
                If Visible AndAlso parent IsNot Nothing Then
                    parent.Invalidate(Bounds)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Passes -1 as the hot rating, so no hover preview is drawn; unfilled stars are hidden unless
    ''' asked for.
    ''' </summary>
    Public Shared Sub DrawStars(ByVal g As Graphics, ByVal anchor As Point, ByVal starColors As ColorElement, ByVal rating As Double, Optional ByVal showAllStars As Boolean = False)
        SyncLock cacheLock
            drawingSurface.Location = anchor
            drawingSurface.Colors = starColors
            drawingSurface.DrawStars(g, rating, -1, showAllStars)
        End SyncLock
    End Sub

    Public Shared Sub DrawStars(ByVal g As Graphics, ByVal anchor As Point, ByVal starColors As ColorElement,
                                ByVal rating As Double, ByVal hotRating As Double, Optional ByVal showAllStars As Boolean = True)
        SyncLock cacheLock
            drawingSurface.Location = anchor
            drawingSurface.Colors = starColors
            drawingSurface.DrawStars(g, rating, hotRating, showAllStars)
        End SyncLock
    End Sub


    ''' <summary>
    ''' Paints with the instance's own committed and hover ratings.
    ''' </summary>
    Public Sub DrawStars(ByVal g As Graphics, showAllStars As Boolean)
        DrawStars(g, Me.Value, Me.lastHotRating, showAllStars)
    End Sub

    Public Sub DrawStars(ByVal g As Graphics, rating As Double, ByVal hotRating As Double, showAllStars As Boolean)
        SyncLock cacheLock
            ' Centers the fixed-height star row vertically inside the panel.
            Dim starTop As Integer = panelBounds.Top + (panelBounds.Height - FixedSize.Height) \ 2
            ' A zero rating shows the bomb image at the first star slot and nothing else.
            If rating = 0 Then
                Dim bomb As Bitmap = GetBomb()
                g.DrawImage(bomb, New Point(Me.Location.X + starOffsets(0), starTop))
            Else
                Dim starOffset As Integer = 0
                If rating < 0 Then
                    rating = -1
                Else
                    ' The 0–5 rating is scaled to 0–100 and snapped to a half step, for example
                    ' 3.2 becomes 64 and then 3, while 3.3 becomes 66 and then 3.5; starOffset
                    ' counts the whole filled stars.
                    rating = GetScaled1To5Rating(rating * 20)
                    starOffset = CInt(Math.Truncate(rating))
                End If
                Dim ratedStar As Bitmap = GetStar(True)
                Dim nonRatedStar As Bitmap = If(showAllStars, GetStar(False), Nothing)
                For i As Integer = 0 To starOffset - 1
                    g.DrawImage(ratedStar, New Point(Me.Location.X + starOffsets(i), starTop))
                Next
                ' A hover at or below the rating, including the -1 "no hover" value, draws the
                ' rating alone: filled stars, an optional half star, then empty stars.
                If hotRating <= rating Then
                    If rating > starOffset Then
                        DrawHalfStar(g, New Point(Me.Location.X + starOffsets(starOffset), starTop), ratedStar, nonRatedStar, showAllStars)
                        starOffset += 1
                    End If
                    If showAllStars Then
                        For i As Integer = starOffset To maximumRating - 1
                            g.DrawImage(nonRatedStar, New Point(Me.Location.X + starOffsets(i), starTop))
                        Next
                    End If
                Else
                    ' When hovering above the rating, filled stars extend to the hovered position.
                    ' Any half star of the rating is drawn over a full rated star, so it appears
                    ' whole inside the preview.
                    Dim hotStarOffset As Integer = CInt(Math.Truncate(hotRating))
                    If rating < 0 Then
                        For i As Integer = 0 To hotStarOffset - 1
                            g.DrawImage(ratedStar, New Point(Me.Location.X + starOffsets(i), starTop))
                        Next
                    Else
                        If rating > starOffset Then
                            DrawHalfStar(g, New Point(Me.Location.X + starOffsets(starOffset), starTop), ratedStar, ratedStar, True)
                            starOffset += 1
                        End If
                        For i As Integer = starOffset To hotStarOffset - 1
                            g.DrawImage(ratedStar, New Point(Me.Location.X + starOffsets(i), starTop))
                        Next
                    End If
                    ' A fractional hot rating below 5 adds a half star at the hovered slot.
                    If hotRating > hotStarOffset AndAlso hotRating < maximumRating Then
                        DrawHalfStar(g, New Point(Me.Location.X + starOffsets(hotStarOffset), starTop), ratedStar, nonRatedStar, showAllStars)
                        hotStarOffset += 1
                    End If
                    If showAllStars Then
                        For i As Integer = hotStarOffset To maximumRating - 1
                            g.DrawImage(nonRatedStar, New Point(Me.Location.X + starOffsets(i), starTop))
                        Next
                    End If
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Draws the left half of the rated image, clipped to (width - 1) \ 2 pixels, optionally over a
    ''' whole unrated star; an 11-pixel star shows 5 filled pixels.
    ''' </summary>
    Private Sub DrawHalfStar(ByVal g As Graphics, ByVal pt As Point, ByVal ratedStar As Bitmap, ByVal nonRatedStar As Bitmap, ByVal showWholeStar As Boolean)
        If showWholeStar Then g.DrawImage(nonRatedStar, pt)
        g.DrawImageUnscaledAndClipped(ratedStar, New Rectangle(pt, New Size((ratedStar.Width - 1) \ 2, ratedStar.Height)))
    End Sub

    Public Shared Function GetRatingAtPoint(ByVal anchor As Point, ByVal offset As Point, ByVal isRated As Boolean) As Double
        SyncLock cacheLock
            drawingSurface.Location = anchor
            Return drawingSurface.GetRatingAtPoint(offset, isRated)
        End SyncLock
    End Function

    ''' <summary>
    ''' Allows 1 scaled pixel of slack above the strip and 3 below. A point just past the right edge
    ''' counts as 5. Stars are scanned right to left: past a star's middle gives i + 1, and its left
    ''' half gives i + 0.5, or i + 1 when half ratings are disabled.
    ''' </summary>
    Public Function GetRatingAtPoint(ByVal pt As Point, ByVal isRated As Boolean) As Double
        Dim starOffset As Double
        If pt.Y < Me.Location.Y - Display.DpiScaledPx(1) OrElse pt.Y >= Bounds.Bottom + Display.DpiScaledPx(3) Then
            starOffset = -1
        Else
            If pt.X >= Bounds.Right Then
                starOffset = If(pt.X <= Bounds.Right + Display.DpiScaledPx(3), 5, -1)
            Else
                Dim xOffset As Integer = pt.X - Me.Location.X
                For i As Integer = maximumRating - 1 To 0 Step -1
                    If xOffset > starOffsets(i) + (starWidth \ 2) Then
                        starOffset = i + 1
                        Exit For
                    ElseIf xOffset >= starOffsets(i) Then
                        If Settings.TaggingSettings.MetaData.DisableHalfRatings Then
                            starOffset = i + 1
                        Else
                            starOffset = i + 0.5
                        End If
                        Exit For
                    End If
                Next
                ' Here no star matched, so the point lies left of the first star: it clears an
                ' existing rating to -1, or gives the bomb rating 0 when the item is unrated.
                If starOffset = 0 Then starOffset = If(xOffset >= starOffsets(0) OrElse isRated, -1, 0)
            End If
        End If
        Return starOffset
    End Function

    ''' <summary>
    ''' Rated stars use ForeColor and unrated ones use ForeColor2, with one bitmap cached per color;
    ''' callers reach this through DrawStars, which holds cacheLock.
    ''' </summary>
    Private Function GetStar(rated As Boolean) As Bitmap
        Dim starColor = If(rated, Colors.ForeColor, Colors.ForeColor2)
        Dim bmap As Bitmap = Nothing
        If starCache.TryGetValue(starColor, bmap) Then Return bmap
        bmap = ImageGenerator.GetStar(starColor)
        starCache.Add(starColor, bmap)
        Return bmap
    End Function

    Private Function GetBomb() As Bitmap
        ' The bomb is the ZeroRating image remapped to ForeColor brightness-adjusted by 0.1,
        ' cached per resulting color.
        Dim bombColor = ColorElement.GetBrightnessAdjustedColor(Colors.ForeColor, 0.1F)
        Dim bmap As Bitmap = Nothing
        If bombCache.TryGetValue(bombColor, bmap) Then Return bmap
        bmap = ImagingHelper.RemapColors(ImageGallery.ZeroRating, bombColor, False)
        bombCache.Add(bombColor, bmap)
        Return bmap
    End Function

    Public Sub OnMouseMove(ByVal pt As Point)
        Dim newHotRating As Double
        ' Outside the strip the preview falls back to the committed value.
        If Not Bounds.Contains(pt) Then
            newHotRating = Me.Value
        Else
            newHotRating = GetRatingAtPoint(pt, (currentRating >= 0))
        End If
        If newHotRating <> lastHotRating Then
            ' Repaints only when the drawing can change: hover values below the rating draw the
            ' same as the rating itself, so moves among them are skipped.
            If parent IsNot Nothing AndAlso (newHotRating >= Me.Value OrElse newHotRating = -1 OrElse lastHotRating > Me.Value) Then parent.Invalidate(Bounds)
            lastHotRating = newHotRating
        End If
    End Sub

    ''' <summary>
    ''' Leaving the control restores the committed rating and repaints if a preview was showing.
    ''' </summary>
    Public Sub OnMouseLeave()
        If parent IsNot Nothing AndAlso lastHotRating <> Me.Value Then
            lastHotRating = Me.Value
            parent.Invalidate(Bounds)
        End If
    End Sub

    ''' <summary>
    ''' The same hit test as hovering picks the new value, and ValueChanged fires only when the
    ''' value actually changes.
    ''' </summary>
    Public Sub OnMouseClick(ByVal pt As Point)
        Dim newValue As Double = GetRatingAtPoint(pt, (currentRating >= 0))
        If newValue <> Me.Value Then
            Me.Value = newValue
            RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Maps a 0–100 score to half-star steps in 10-point bands centered on multiples of 10, for
    ''' example 14 to 0.5, 15 to 1 and 95 or more to 5; zero and negatives pass through unchanged.
    ''' </summary>
    Public Shared Function GetScaled1To5Rating(ByVal rating As Double) As Double
        Select Case rating
            Case Is <= 0
                Return rating
            Case Is < 15
                Return 0.5
            Case Is < 25
                Return 1
            Case Is < 35
                Return 1.5
            Case Is < 45
                Return 2
            Case Is < 55
                Return 2.5
            Case Is < 65
                Return 3
            Case Is < 75
                Return 3.5
            Case Is < 85
                Return 4
            Case Is < 95
                Return 4.5
            Case Else
                Return 5
        End Select
    End Function
End Class
