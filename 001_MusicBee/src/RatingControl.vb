''' <summary>
''' Draws and hit-tests a row of five rating stars in half-star steps, either as an instance tied to
''' an owner control that it invalidates, or through Shared helpers that reposition one shared
''' instance while holding drawLock. SetSize lays out the star offsets inside the bounds, Draw
''' paints full, half and empty star bitmaps at those offsets, and GetRatingAt turns a point back
''' into a rating. UpdateHover, ClearHover and HandleClick feed mouse positions into hoverRating and
''' rating, and HandleClick raises the changed handler. Ratings run from 0 to 5 in halves, with -1
''' meaning none.
''' </summary>
Friend NotInheritable Class RatingControl
    Private changedHandler As EventHandler
    Public HasBorder As Boolean = False
    Public Theme As ColorScheme
    Public AutoInvalidate As Boolean = True
    Private owner As Control
    ''' <summary>
    ''' Left edge of each of the five stars, relative to the bounds' left; filled in by SetSize.
    ''' </summary>
    Private ReadOnly starOffsets As Integer() = New Integer(4) {}
    Private bounds As Rectangle
    ''' <summary>
    ''' rating and hoverRating use -1 for no value; hoverRating equal to -1 makes Draw show rating
    ''' instead.
    ''' </summary>
    Private rating As Double = -1.0
    Private hoverRating As Double = -1.0
    Public Shared ReadOnly StarSize As Size = New Size(DisplayScale.ScaleTable(68), DisplayScale.ScaleTable(12))
    ''' <summary>
    ''' Used by the Shared Draw and GetRatingAt overloads; the static constructor sizes it to
    ''' StarSize so its offsets exist before first use.
    ''' </summary>
    Private Shared ReadOnly sharedInstance As RatingControl = New RatingControl()
    Private Shared ReadOnly starWidth As Integer = DisplayScale.ScaleTable(13) - DisplayScale.ScaleTable(2)
    Private Shared ReadOnly drawLock As Object = New Object()
    Private Shared ReadOnly backgroundCache As Dictionary(Of Color, Bitmap) = New Dictionary(Of Color, Bitmap)()
    Private Shared ReadOnly starCache As Dictionary(Of Color, Bitmap) = New Dictionary(Of Color, Bitmap)()

    Shared Sub New()
        sharedInstance.SetSize(StarSize)
    End Sub

    Public Sub New()
    End Sub

    Public Sub New(ByVal control As Control)
        owner = control
    End Sub

    Public Sub AddChangedHandler(ByVal handler As EventHandler)
        ' Lock-free subscribe: the combined delegate is swapped in only if the field still holds
        ' the value read, otherwise the loop retries with the newer value, so concurrent adds are
        ' not lost.
        Dim current As EventHandler = changedHandler
        Dim previous As EventHandler
        Do
            previous = current
            Dim combined As EventHandler = CType([Delegate].Combine(previous, handler), EventHandler)
            current = System.Threading.Interlocked.CompareExchange(changedHandler, combined, previous)
        Loop While current IsNot previous
    End Sub

    Public Sub RemoveChangedHandler(ByVal handler As EventHandler)
        ' Same compare-and-swap retry as AddChangedHandler, applied to removal.
        Dim current As EventHandler = changedHandler
        Dim previous As EventHandler
        Do
            previous = current
            Dim remaining As EventHandler = CType([Delegate].Remove(previous, handler), EventHandler)
            current = System.Threading.Interlocked.CompareExchange(changedHandler, remaining, previous)
        Loop While current IsNot previous
    End Sub

    Public Sub SetOwner(ByVal control As Control)
        owner = control
    End Sub

    Public Function GetBounds() As Rectangle
        Return bounds
    End Function

    Public Sub SetBounds(ByVal value As Rectangle)
        SetSize(value.Size)
        SetLocation(value.Location)
    End Sub

    Public Function GetLocation() As Point
        Return bounds.Location
    End Function

    Public Sub SetLocation(ByVal position As Point)
        ' Moving the control clears hoverRating, since a hover value computed at the old position
        ' no longer fits.
        If position <> bounds.Location Then
            hoverRating = -1.0
            bounds.Location = position
        End If
    End Sub

    Public Function GetTop() As Integer
        Return bounds.Top
    End Function

    ''' <summary>
    ''' Unlike SetLocation, SetTop and SetLeft change the position without resetting hoverRating.
    ''' </summary>
    Public Sub SetTop(ByVal value As Integer)
        bounds.Y = value
    End Sub

    Public Function GetLeft() As Integer
        Return bounds.Left
    End Function

    Public Sub SetLeft(ByVal value As Integer)
        bounds.X = value
    End Sub

    Public Function GetRight() As Integer
        Return bounds.Right
    End Function

    Public Function GetSize() As Size
        Return bounds.Size
    End Function

    Public Sub SetSize(ByVal value As Size)
        ' Offsets are recomputed only when the size actually changes, so a later change to
        ' HasBorder takes effect at the next size change.
        If value <> bounds.Size Then
            bounds.Size = value
            Dim remaining, index, spacing As Integer
            Dim offset As Integer = If(HasBorder, 1, 0)
            spacing = DisplayScale.ScaleTable(2)
            Dim totalWidth As Integer = 5 * (starWidth + spacing)
            ' Space beyond five stars and gaps, two pixels more with a border, is spread out: one
            ' twentieth goes to each gap, and half of what is left becomes the left margin. With
            ' starWidth 11, spacing 2 and width 105 without a border: totalWidth 65, remaining 40,
            ' extra 2, spacing 4, remaining 32, offset 16, giving offsets 16, 31, 46, 61 and 76.
            remaining = bounds.Width - If(Not HasBorder, totalWidth, totalWidth + 2)
            If remaining > 0 Then
                Dim extra As Integer = remaining \ 20
                spacing += extra
                remaining -= extra * 4
                offset += remaining \ 2
            End If
            starOffsets(0) = offset
            For index = 1 To 4
                starOffsets(index) = starOffsets(index - 1) + starWidth + spacing
            Next
        End If
    End Sub

    Public Function GetRating() As Double
        Return rating
    End Function

    Public Sub SetRating(ByVal value As Double)
        ' Values above 5 are clamped to 5, and any negative value becomes the -1 no-rating marker.
        If value > 5.0 Then
            value = 5.0
        ElseIf value < 0.0 Then
            value = -1.0
        End If
        If value <> rating Then
            rating = value
            ' The hover display is synced to the new rating so the next paint shows it; the owner
            ' is repainted only when AutoInvalidate is set and an owner exists.
            hoverRating = rating
            If AutoInvalidate AndAlso owner IsNot Nothing Then
                owner.Invalidate(GetBounds())
            End If
        End If
    End Sub

    Public Shared Sub Draw(ByVal g As Graphics, ByVal position As Point, ByVal colors As ColorScheme, ByVal value As Double, ByVal showEmpty As Boolean)
        ' The shared instance's location and Theme are changed before drawing, so the lock keeps
        ' concurrent callers from painting at each other's positions.
        SyncLock drawLock
            sharedInstance.SetLocation(position)
            sharedInstance.Theme = colors
            sharedInstance.Draw(g, value, -1.0, showEmpty)
        End SyncLock
    End Sub

    Public Shared Sub Draw(ByVal g As Graphics, ByVal position As Point, ByVal colors As ColorScheme, ByVal value As Double, ByVal hoverValue As Double, ByVal showEmpty As Boolean)
        SyncLock drawLock
            sharedInstance.SetLocation(position)
            sharedInstance.Theme = colors
            sharedInstance.Draw(g, value, hoverValue, showEmpty)
        End SyncLock
    End Sub

    Public Sub Draw(ByVal g As Graphics, ByVal showEmpty As Boolean)
        Me.Draw(g, GetRating(), hoverRating, showEmpty)
    End Sub

    Public Sub Draw(ByVal g As Graphics, ByVal value As Double, ByVal hoverValue As Double, ByVal showEmpty As Boolean)
        Dim top, filledCount As Integer
        Dim hoverCount As Integer
        Dim fullStar, emptyStar As Bitmap

        SyncLock drawLock
            ' Stars are centred vertically in the bounds at their fixed StarSize height.
            top = bounds.Top + (bounds.Height - StarSize.Height) \ 2
            ' A rating of exactly 0 paints a single background image at the first star offset
            ' instead of any stars.
            If value = 0.0 Then
                g.DrawImage(GetBackground(), New Point(GetLocation().X + starOffsets(0), top))
                Return
            End If

            If value < 0.0 Then
                value = -1.0
                filledCount = 0
            Else
                ' Draw expects value on the 0 to 5 scale; multiplying by 20 feeds RoundRating's 0
                ' to 100 bands, so 3.2 becomes 64 and then 3.0, while 3.25 becomes 65 and then
                ' 3.5. filledCount is the whole-star part.
                value = RoundRating(value * 20.0)
                filledCount = CInt(Fix(value))
            End If

            fullStar = GetStar(True)
            ' emptyStar is left Nothing without showEmpty; DrawHalfStar and the empty loops draw
            ' it only when showEmpty is true.
            emptyStar = If(Not showEmpty, Nothing, GetStar(False))

            ' Without a hover value the stored value is drawn; otherwise hoverValue alone decides
            ' the stars, unrounded, and value is ignored.
            If hoverValue = -1.0 Then
                For index As Integer = 0 To filledCount - 1
                    g.DrawImage(fullStar, New Point(GetLocation().X + starOffsets(index), top))
                Next
                If value > filledCount Then
                    DrawHalfStar(g, New Point(GetLocation().X + starOffsets(filledCount), top), fullStar, emptyStar, showEmpty)
                    filledCount += 1
                End If
                If showEmpty Then
                    For index As Integer = filledCount To 4
                        g.DrawImage(emptyStar, New Point(GetLocation().X + starOffsets(index), top))
                    Next
                End If
            Else
                hoverCount = CInt(Fix(hoverValue))
                For index As Integer = 0 To hoverCount - 1
                    g.DrawImage(fullStar, New Point(GetLocation().X + starOffsets(index), top))
                Next
                ' The hover half star is drawn only below 5, since 5 already fills every star.
                If hoverValue > hoverCount AndAlso hoverValue < 5.0 Then
                    DrawHalfStar(g, New Point(GetLocation().X + starOffsets(hoverCount), top), fullStar, emptyStar, showEmpty)
                    hoverCount += 1
                End If
                If showEmpty Then
                    For index As Integer = hoverCount To 4
                        g.DrawImage(emptyStar, New Point(GetLocation().X + starOffsets(index), top))
                    Next
                End If
            End If
        End SyncLock
    End Sub

    Private Sub DrawHalfStar(ByVal g As Graphics, ByVal position As Point, ByVal fullStar As Bitmap, ByVal emptyStar As Bitmap, ByVal showEmpty As Boolean)
        If showEmpty Then
            g.DrawImage(emptyStar, position)
        End If
        ' The full star is clipped to its left half, rounded up for odd widths, over the empty
        ' star when one is shown.
        g.DrawImageUnscaledAndClipped(fullStar, New Rectangle(position, New Size((fullStar.Width + 1) \ 2, fullStar.Height)))
    End Sub

    Public Shared Function GetRatingAt(ByVal location As Point, ByVal position As Point, ByVal allowNone As Boolean) As Double
        SyncLock drawLock
            sharedInstance.SetLocation(location)
            Return sharedInstance.GetRatingAt(position, allowNone)
        End SyncLock
    End Function

    Public Function GetRatingAt(ByVal position As Point, ByVal allowNone As Boolean) As Double
        ' The hit band reaches one scaled pixel above and three below the bounds. Up to three
        ' scaled pixels right of the bounds counts as 5, and anything farther right gives -1.
        If position.Y >= GetLocation().Y - DisplayScale.ScaleTable(1) AndAlso position.Y < GetBounds().Bottom + DisplayScale.ScaleTable(3) Then
            If position.X >= GetBounds().Right Then
                Return If(position.X > GetBounds().Right + DisplayScale.ScaleTable(3), -1, 5)
            End If

            Dim offset As Integer = position.X - GetLocation().X
            ' Stars are scanned right to left: past a star's midpoint gives a whole star, its left
            ' half gives a half. With offsets 16 and 31 and starWidth 11, x offset 20 gives 0.5
            ' and 25 gives 1.0, or 1.0 for both when half ratings are disabled.
            For index As Integer = 4 To 0 Step -1
                If offset > starOffsets(index) + starWidth \ 2 Then
                    Return index + 1.0
                End If
                If offset >= starOffsets(index) Then
                    If TagSettings.TagWriteSettings.DisableHalfRatings Then
                        Return index + 1.0
                    End If
                    Return index + 0.5
                End If
            Next
            ' Left of the first star returns -1 when allowNone is set, otherwise 0.
            Return If(allowNone, -1, 0)
        End If
        Return -1.0
    End Function

    Private Function GetStar(ByVal full As Boolean) As Bitmap
        ' Full stars use the accent colour and empty stars the hover colour; bitmaps are cached
        ' per colour and shared by every instance, and this is reached only from Draw while
        ' drawLock is held.
        Dim starColor As Color = If(full, Theme.AccentColor, Theme.HoverColor)
        Dim image As Bitmap = Nothing
        If starCache.TryGetValue(starColor, image) Then
            Return image
        End If
        image = ArtworkIcons.CreateStarBitmap(starColor)
        starCache.Add(starColor, image)
        Return image
    End Function

    Private Function GetBackground() As Bitmap
        Dim image As Bitmap = Nothing
        ' The image for a zero rating, cached per accent colour.
        If backgroundCache.TryGetValue(Theme.AccentColor, image) Then
            Return image
        End If
        image = ImageLoader.ezx(IconResources.amux, Theme.AccentColor)
        backgroundCache(Theme.AccentColor) = image
        Return image
    End Function

    Public Sub UpdateHover(ByVal position As Point)
        Dim value As Double
        ' Outside the bounds the hover falls back to the stored rating. Inside, a rated control
        ' may hover to -1 left of the stars, while an unrated one gets 0. The owner is repainted
        ' only when the hover value changes.
        If Not GetBounds().Contains(position) Then
            value = GetRating()
        Else
            value = Me.GetRatingAt(position, rating >= 0.0)
        End If
        If value <> hoverRating Then
            hoverRating = value
            If owner IsNot Nothing Then
                owner.Invalidate(GetBounds())
            End If
        End If
    End Sub

    Public Sub ClearHover()
        ' Does nothing without an owner, so hoverRating is not reset for owner-less instances.
        If owner IsNot Nothing AndAlso hoverRating <> GetRating() Then
            hoverRating = GetRating()
            owner.Invalidate(GetBounds())
        End If
    End Sub

    Public Sub HandleClick(ByVal position As Point)
        ' A click outside the hit band gives -1, which clears an existing rating; on an unrated
        ' control, a click left of the stars gives 0, which Draw shows as the background image.
        ' The handler is raised only when the value changes.
        Dim value As Double = Me.GetRatingAt(position, rating >= 0.0)
        If value <> GetRating() Then
            SetRating(value)
            changedHandler?.Invoke(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Maps a 0 to 100 value onto half-star steps in bands ten wide, centred on multiples of ten:
    ''' 14 gives 0.5, 72 gives 3.5 and 95 or more gives 5. Values of 0 or below are returned
    ''' unchanged.
    ''' </summary>
    Public Shared Function RoundRating(ByVal value As Double) As Double
        Select Case value
            Case Is <= 0.0
                Return value
            Case Is < 15.0
                Return 0.5
            Case Is < 25.0
                Return 1.0
            Case Is < 35.0
                Return 1.5
            Case Is < 45.0
                Return 2.0
            Case Is < 55.0
                Return 2.5
            Case Is < 65.0
                Return 3.0
            Case Is < 75.0
                Return 3.5
            Case Is < 85.0
                Return 4.0
            Case Is < 95.0
                Return 4.5
            Case Else
                Return 5.0
        End Select
    End Function

    Public Shared Function ParseRating(ByVal text As String) As Double
        Dim value As Double
        ' Unparsable or negative text gives -1. Values above 5 are read as 0 to 100 and banded, so
        ' "72" gives 3.5 and "8" gives 0.5. Otherwise the value is truncated down to a half step,
        ' so "3.7" gives 3.5. Parsing follows Double.TryParse's current-culture rules.
        If Not Double.TryParse(text, value) OrElse value < 0.0 Then
            Return -1.0
        ElseIf value > 5.0 Then
            Return RoundRating(value)
        Else
            Return Math.Truncate(value * 2.0) / 2.0
        End If
    End Function
End Class
