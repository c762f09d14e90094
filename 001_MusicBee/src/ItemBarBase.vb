' Base class for a bar of item slots that is painted onto a host control and driven by mouse
' events passed in from outside. Slot 0 supplies the bar's background. RenderBackground draws that
' background, plus the brush, bitmap or animated slices of the other slots, into BackBuffer.
' OnPaint hands the buffer the paint Graphics, then draws each slot's state image and calls the
' PaintItem hook. Slot bounds are in host coordinates, so ToLocalRectangle and ToLocalPoint shift
' them into buffer space. Each Handle* mouse method first runs HitTestItem, which updates slot
' states and hotSlot, and then forwards the hit slot to an overridable On* hook.
Partial Friend MustInherit Class ItemBarBase
    Implements IPanelHost

#Region "Fields"
    Public TextFont As Font
    Public Theme As ColorSchemeSet
    ''' <summary>
    ''' Fixed at construction; GetCategory returns it unchanged.
    ''' </summary>
    Private ReadOnly category As Integer
    Protected HostControl As Control
    ''' <summary>
    ''' The bar's rectangle in host control coordinates; changing it through SetBounds makes
    ''' OnBoundsChanged fire.
    ''' </summary>
    Protected Bounds As Rectangle
    Private enabled As Boolean = True
    ''' <summary>
    ''' Slot found under the pointer by the last HitTestItem; a non-Nothing value is what lets a
    ''' later miss call ClearHoverState.
    ''' </summary>
    Private hotSlot As ItemSlot = Nothing
    ''' <summary>
    ''' Index 0 holds the background slot used by RenderBackground; higher indexes are the item
    ''' slices drawn on top of it.
    ''' </summary>
    Protected Items() As ItemSlot
    ''' <summary>
    ''' When set, hit testing visits the middle slots in the opposite order while the first and last
    ''' keep their places.
    ''' </summary>
    Protected IsReversed As Boolean
    Protected UseBackBuffer As Boolean = True
    ''' <summary>
    ''' Surface that RenderBackground draws into through ymz; OnPaint passes it the paint Graphics,
    ''' bounds and clip only while UseBackBuffer is set.
    ''' </summary>
    Protected BackBuffer As FileServices.RenderSurface
    Protected UseFillPattern As Boolean = True
    Protected PatternFillPainter As FileServices.Anchor
    Protected ImageFillPainter As FileServices.ImageCodec
    ''' <summary>
    ''' Passed to PatternFillPainter together with the background rectangle.
    ''' </summary>
    Protected PatternOffset As Point
    Private isInitialized As Boolean = True
    Private baseSize As Size

    Public Sub New(ByVal host As Control, ByVal categoryId As Integer)
        HostControl = host
        category = categoryId
        TextFont = Fonts.BaseFont
    End Sub
#End Region

#Region "Interface"
    ''' <summary>
    ''' Disposes the background brush and every non-Nothing bitmap of each slot; the fields
    ''' themselves are not cleared.
    ''' </summary>
    Public Overridable Sub DisposeItemImages() Implements IPanelHost.DisposeItemImages
        For Each slot As ItemSlot In Items
            If slot.Background IsNot Nothing Then slot.Background.Dispose()
            If slot.Images IsNot Nothing Then
                For x As Integer = 0 To slot.Images.Length - 1
                    If slot.Images(x) IsNot Nothing Then slot.Images(x).Dispose()
                Next
            End If
        Next
    End Sub

    Public Overridable Sub SetHostControl(ByVal host As Control)
        HostControl = host
    End Sub

    Public Overridable Sub ApplyState(Optional ByVal value As Boolean = False) Implements IPanelHost.ApplyState
    End Sub

    Public Overridable Sub RefreshLayout() Implements IPanelHost.__nff480363ebedf13476b67ecc
    End Sub

    Public Overridable Sub Reset() Implements IPanelHost.Reset
    End Sub

    Public Function GetCategory() As Integer Implements IPanelHost.GetCategory
        Return category
    End Function

    Protected Overridable Function CanActivate(ByVal alignment As BarAlignment) As Boolean
        Return False
    End Function

    Public Function GetIsInitialized() As Boolean Implements IPanelHost.GetIsInitialized
        Return Me.isInitialized
    End Function

    Public Sub SetIsInitialized(ByVal value As Boolean) Implements IPanelHost.SetIsInitialized
        Me.isInitialized = value
    End Sub

    Protected Overridable Function ItemHeight() As Integer
        Return DisplayScale.LineHeight + DisplayScale.ScaleTable(9)
    End Function

    Protected Overridable Function GetItemTooltip(ByVal alignment As BarAlignment, Optional ByVal extended As Boolean = False) As String
        Return Nothing
    End Function

    Protected Overridable Function BuildContextMenuItems(ByVal alignment As BarAlignment, ByVal context As MenuContext, ByVal extended As Boolean) As List(Of ToolStripItem)
        Return Nothing
    End Function

    Protected Overridable Function GetItemSpacing(ByVal alignment As BarAlignment) As Integer
        Return 0
    End Function

    Public Function GetEnabled() As Boolean Implements IPanelHost.GetEnabled
        Return enabled
    End Function

    Public Sub SetEnabled(ByVal value As Boolean) Implements IPanelHost.SetEnabled
        ' Only a real change reaches OnEnabledChanged, so setting the same value twice raises the
        ' hook once.
        If value <> enabled Then
            enabled = value
            OnEnabledChanged(EventArgs.Empty)
        End If
    End Sub

    Protected Overridable Sub OnEnabledChanged(ByVal e As EventArgs)
    End Sub

    Protected Overridable Function GetDefaultMode() As ItemDrawMode
        Return 2
    End Function

    Public Function GetBaseSize() As Size Implements IPanelHost.GetBaseSize
        Return baseSize
    End Function

    Public Sub SetBaseSize(ByVal value As Size) Implements IPanelHost.SetBaseSize
        baseSize = value
    End Sub

    Public Overridable Function GetPreferredSize() As Size Implements IPanelHost.GetPreferredSize
        Return preferredSize
    End Function

    Public Overridable Sub SetPreferredSize(ByVal value As Size) Implements IPanelHost.SetPreferredSize
        preferredSize = value
    End Sub
    Private preferredSize As Size

    Public Overridable Function GetMaximumSize() As Size Implements IPanelHost.GetMaximumSize
        Return maximumSize
    End Function

    Public Overridable Sub SetMaximumSize(ByVal value As Size) Implements IPanelHost.__nd8b5ba46b547c402fccce86d
        maximumSize = value
    End Sub
    Private maximumSize As Size

    Public Function GetBounds() As Rectangle Implements IPanelHost.GetBounds
        Return Bounds
    End Function

    Public Sub SetBounds(ByVal value As Rectangle) Implements IPanelHost.SetBounds
        ' Same guard as SetEnabled: OnBoundsChanged runs only when the rectangle actually differs.
        If value <> Bounds Then
            Bounds = value
            OnBoundsChanged()
        End If
    End Sub

    ''' <summary>
    ''' Rectangle of the bar's size at origin 0,0, the space that ToLocalRectangle maps slot bounds
    ''' into.
    ''' </summary>
    Protected Function GetLocalBounds() As Rectangle
        Return New Rectangle(0, 0, GetBounds().Width, GetBounds().Height)
    End Function

    Protected Function GetLocation() As Point
        Return GetBounds().Location
    End Function

    Protected Function GetSize() As Size
        Return GetBounds().Size
    End Function

    Protected Function GetWidth() As Integer
        Return GetBounds().Width
    End Function

    Protected Function GetHeight() As Integer
        Return GetBounds().Height
    End Function

    Protected Sub SetHeight(ByVal value As Integer)
        ' Goes through SetBounds, so a height change also triggers OnBoundsChanged.
        SetBounds(New Rectangle(GetBounds().X, GetBounds().Y, GetBounds().Width, value))
    End Sub

    Protected Overridable Sub OnBoundsChanged()
    End Sub

    ''' <summary>
    ''' Converts host coordinates to bar-local ones by subtracting the bar's origin; with the bar at
    ''' (100,20), a slot at (130,25,40,16) becomes (30,5,40,16).
    ''' </summary>
    Protected Function ToLocalRectangle(ByVal rect As Rectangle) As Rectangle
        Return New Rectangle(rect.X - GetBounds().X, rect.Y - GetBounds().Y, rect.Width, rect.Height)
    End Function

    Protected Function ToLocalPoint(ByVal pt As Point) As Point
        Return New Point(pt.X - GetBounds().X, pt.Y - GetBounds().Y)
    End Function

    Protected Overridable Sub ResizeBuffer()
        ' Nothing happens unless buffering is on and BackBuffer.ymv() differs from the bar size;
        ' ymy then receives the new size and the background is rendered again so the buffer
        ' matches the bar.
        If UseBackBuffer AndAlso BackBuffer.ymv() <> GetSize() Then
            BackBuffer.ymy(GetSize())
            RenderBackground()
        End If
    End Sub

    Protected Sub RenderBackground()
        ' AndAlso binds tighter than OrElse, so rendering happens when slot 0 has a brush, or when
        ' either painter exists and UseFillPattern is set.
        If Items(0).Background IsNot Nothing OrElse (PatternFillPainter IsNot Nothing OrElse ImageFillPainter IsNot Nothing) AndAlso UseFillPattern Then
            BackBuffer.ymz(Sub(g As Graphics)
                               ' The base fill is drawn with AssumeLinear compositing; the slices
                               ' switch to GammaCorrected below.
                               g.CompositingQuality = Drawing2D.CompositingQuality.AssumeLinear
                               Dim slot As ItemSlot, rect, r As Rectangle

                               rect = ToLocalRectangle(Items(0).Bounds)
                               ' Priority: the image painter when fill patterns are on, then slot
                               ' 0's brush when no pattern painter exists, otherwise the pattern
                               ' painter with PatternOffset.
                               If ImageFillPainter IsNot Nothing AndAlso UseFillPattern Then
                                   ImageFillPainter.ykx(g, rect.Location, New Rectangle(0, 0, rect.Width, rect.Height))
                               ElseIf PatternFillPainter Is Nothing Then
                                   g.FillRectangle(Items(0).Background, rect)
                               Else
                                   PatternFillPainter.ysy(g, rect, PatternOffset)
                               End If

                               g.CompositingQuality = Drawing2D.CompositingQuality.GammaCorrected 'now draw the slices
                               ' Starts at 1 because slot 0 was already drawn as the base fill;
                               ' Invisible slots are skipped.
                               For x As Integer = 1 To Items.Length - 1
                                   slot = Items(x)
                                   If slot.IsEnabled() Then
                                       ' Each slice has its own Try, so an exception in one slice
                                       ' is dropped and the remaining slices are still rendered.
                                       Try
                                           ' An animation for which ylv returns True takes
                                           ' precedence over the slot's brush or bitmap.
                                           If slot.Animation.ylv() Then
                                               slot.Animation.ymd(g, ToLocalPoint(slot.GetLocation()))
                                           ElseIf slot.Background IsNot Nothing Then
                                               r = ToLocalRectangle(slot.Bounds)
                                               ' Padding shrinks the fill area: bounds (30,5,40,16)
                                               ' with padding 2 left, 2 right, 1 top and 1 bottom
                                               ' give (32,6,36,14).
                                               r.X += slot.ItemPadding.Left : r.Width -= slot.ItemPadding.Horizontal : r.Y += slot.ItemPadding.Top : r.Height -= slot.ItemPadding.Vertical

                                               Dim ttb As TextureBrush

                                               ttb = TryCast(slot.Background, TextureBrush)
                                               If ttb IsNot Nothing Then
                                                   ' Moves the texture origin to the slice's corner so
                                                   ' the tile starts at its top-left, then resets the
                                                   ' transform so the brush is unchanged for later
                                                   ' fills.
                                                   ttb.TranslateTransform(r.X, r.Y)
                                                   g.FillRectangle(ttb, r)
                                                   ttb.ResetTransform()
                                               Else
                                                   Dim lgb As System.Drawing.Drawing2D.LinearGradientBrush

                                                   lgb = TryCast(slot.Background, System.Drawing.Drawing2D.LinearGradientBrush)
                                                   If lgb IsNot Nothing Then
                                                       ' TileFlipX mirrors the gradient where the fill
                                                       ' extends past the brush rectangle; Tile is restored
                                                       ' afterwards.
                                                       lgb.WrapMode = System.Drawing.Drawing2D.WrapMode.TileFlipX
                                                       g.FillRectangle(lgb, r)
                                                       lgb.WrapMode = System.Drawing.Drawing2D.WrapMode.Tile
                                                   Else
                                                       g.FillRectangle(slot.Background, r)
                                                   End If
                                               End If
                                           ElseIf slot.UseBitmapBackground Then
                                               Dim bmpSlice As Bitmap

                                               bmpSlice = slot.Images(0)
                                               ' Drawing holds the bitmap's monitor, so other code
                                               ' that locks the same bitmap cannot use it at the
                                               ' same moment.
                                               SyncLock bmpSlice
                                                   g.DrawImage(bmpSlice, ToLocalPoint(slot.GetLocation()))
                                               End SyncLock
                                           End If
                                       Catch
                                       End Try
                                   End If
                               Next
                           End Sub)
        End If
    End Sub

    Public Overridable Sub OnPaint(ByVal e As PaintEventArgs)
        ' The buffer is handled first, limited to the clip rectangle, so slot images are drawn
        ' over the background.
        If UseBackBuffer Then BackBuffer.yna(e.Graphics, GetBounds(), e.ClipRectangle)
        e.Graphics.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.GammaCorrected

        Dim slot As ItemSlot
        For x As Integer = 0 To Items.Length - 1
            slot = Items(x)
            If slot.IsEnabled() Then
                ' Slots outside the invalidated area are skipped, so an Invalidate of one slot's
                ' bounds repaints only that slot.
                If e.ClipRectangle.IntersectsWith(slot.Bounds) Then
                    Try
                        ' State images are drawn only for slots whose look was not already
                        ' rendered into the back buffer, that is, slots without a bitmap
                        ' background or brush.
                        If slot.Images IsNot Nothing AndAlso Not slot.UseBitmapBackground AndAlso slot.Background Is Nothing Then
                            ' Images are indexed by state: 0 for Neutral, 1 for Pressed (only when
                            ' HasSecondImage is True), 2 for Disabled; Invisible slots never get
                            ' here.
                            Select Case slot.State
                                Case SlotState.Neutral
                                    If slot.Images(0) IsNot Nothing Then e.Graphics.DrawImage(slot.Images(0), slot.GetLocation())
                                Case SlotState.Disabled
                                    If slot.Images(2) IsNot Nothing Then e.Graphics.DrawImage(slot.Images(2), slot.GetLocation())
                                Case SlotState.Pressed
                                    If slot.HasSecondImage() AndAlso slot.Images(1) IsNot Nothing Then e.Graphics.DrawImage(slot.Images(1), slot.GetLocation())
                            End Select
                        End If
                        ' Called for every painted slot, whether or not a state image was drawn.
                        PaintItem(e, slot)
                    Catch
                    End Try
                End If
            End If
        Next
        e.Graphics.CompositingQuality = Drawing2D.CompositingQuality.Default
    End Sub

    Protected Overridable Sub PaintItem(ByVal e As PaintEventArgs, ByVal slot As ItemSlot)
    End Sub

    Public Overridable Function GetTooltip(ByVal e As MouseEventArgs) As String
        ' Uses the current cursor position rather than e, and includes slots in the Disabled
        ' state, so they can still show a tooltip.
        Dim slot As ItemSlot = FindItemAt(HostControl.PointToClient(Control.MousePosition), True)
        Return If(slot Is Nothing, Nothing, slot.Tooltip)
    End Function

    ''' <summary>
    ''' Returns the first slot whose bounds, inflated by its HorizontalInflate and VerticalInflate,
    ''' contain pt, or Nothing. Invisible slots never match; Disabled slots match only when
    ''' includeDisabled is True.
    ''' </summary>
    Protected Function FindItemAt(ByVal pt As Point, ByVal includeDisabled As Boolean) As ItemSlot
        Dim r As Rectangle

        ' Scans from the last slot down. With five slots and IsReversed set, the visited indexes
        ' are 4, 1, 2, 3, 0: the middle slots run in ascending order while the ends keep their
        ' place.
        For i As Integer = Items.Length - 1 To 0 Step -1
            Dim slot As ItemSlot = Items(If(Not IsReversed OrElse i = 0 OrElse i = Items.Length - 1, i, Items.Length - 1 - i))
            If slot.IsEnabled() Then
                If slot.IsVisible() OrElse includeDisabled Then
                    r = slot.Bounds
                    ' Inflate grows both sides, so a 20-pixel-wide slot with HorizontalInflate 3
                    ' is hit across 26 pixels starting 3 pixels to its left.
                    If slot.HorizontalInflate > 0 Then r.Inflate(slot.HorizontalInflate, 0)
                    If slot.VerticalInflate > 0 Then r.Inflate(0, slot.VerticalInflate)

                    If r.Contains(pt) Then
                        Return slot
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function

    Public Overridable Sub ProcessMouseMove(ByVal e As MouseEventArgs)
        HitTestItem(e, Nothing)
    End Sub

    ''' <summary>
    ''' Finds the slot under the pointer with the same scan order as FindItemAt, enlarging each hit
    ''' area by margin, which is zero when Nothing is passed. The first selectable, non-Disabled
    ''' match becomes the result and is put in the Pressed state if it has a second image. Every
    ''' other enabled slot that is Pressed returns to Neutral and is invalidated. No slot is scanned
    ''' while the pointer is outside the bar.
    ''' </summary>
    Protected Function HitTestItem(ByVal e As MouseEventArgs, ByVal margin As Size) As ItemSlot
        Dim slot As ItemSlot
        Dim hitSlot As ItemSlot = Nothing

        If GetBounds().Contains(e.Location) Then
            For i As Integer = Items.Length - 1 To 0 Step -1
                slot = Items(If(Not IsReversed OrElse i = 0 OrElse i = Items.Length - 1, i, Items.Length - 1 - i))
                If slot.IsEnabled() Then
                    Dim rct As Rectangle = slot.Bounds

                    If slot.HorizontalInflate > 0 Then rct.Inflate(slot.HorizontalInflate, 0)
                    If slot.VerticalInflate > 0 Then rct.Inflate(0, slot.VerticalInflate)

                    If hitSlot Is Nothing Then
                        If Rectangle.Inflate(rct, margin.Width, margin.Height).Contains(e.Location) Then
                            If slot.IsSelectable AndAlso slot.IsVisible() Then
                                If slot.HasSecondImage() AndAlso slot.State <> SlotState.Pressed Then
                                    slot.State = SlotState.Pressed
                                    HostControl.Invalidate(slot.Bounds)
                                End If
                                hitSlot = slot
                            End If
                            ' Skips the reset below, so a contained slot keeps its state even when
                            ' it is not selectable.
                            Continue For
                        End If
                    End If

                    If slot.State = SlotState.Pressed Then
                        slot.State = SlotState.Neutral
                        HostControl.Invalidate(slot.Bounds)
                    End If
                End If
            Next
        End If

        ' A hit forwards to OnItemMouseMove; a miss after an earlier hit clears hover state once,
        ' and hotSlot then records the result for the next call.
        If hitSlot IsNot Nothing Then
            OnItemMouseMove(New ItemMouseArgs(e, hitSlot))
        ElseIf hotSlot IsNot Nothing Then
            ClearHoverState(e)
        End If
        hotSlot = hitSlot

        Return hitSlot
    End Function

    Protected Overridable Sub OnItemMouseMove(ByVal e As ItemMouseArgs)
    End Sub

    Public Overridable Sub ClearHoverState(ByVal e As EventArgs)
        ' Returns every Pressed slot to Neutral and invalidates it; Invisible slots are left
        ' untouched.
        hotSlot = Nothing
        For x As Integer = Items.Length - 1 To 0 Step -1
            Dim slot As ItemSlot = Items(x)
            If slot.IsEnabled() AndAlso slot.State = SlotState.Pressed Then
                slot.State = SlotState.Neutral
                HostControl.Invalidate(slot.Bounds)
            End If
        Next
    End Sub

    Public Overridable Sub HandleMouseDown(ByVal e As MouseEventArgs)
        ' Every Handle* method hit-tests first, so hover states are refreshed by clicks and wheel
        ' events too, and only a selectable, non-Disabled slot under the pointer reaches the hook.
        Dim slot As ItemSlot = HitTestItem(e, Nothing)
        If slot IsNot Nothing Then
            OnItemMouseDown(New ItemMouseArgs(e, slot))
        End If
    End Sub

    Protected Overridable Sub OnItemMouseDown(ByVal e As ItemMouseArgs)
    End Sub

    Public Overridable Sub HandleMouseUp(ByVal e As MouseEventArgs)
        Dim slot As ItemSlot = HitTestItem(e, Nothing)
        If slot IsNot Nothing Then
            OnItemMouseUp(New ItemMouseArgs(e, slot))
        End If
    End Sub

    Protected Overridable Sub OnItemMouseUp(ByVal e As ItemMouseArgs)
    End Sub

    Public Overridable Sub HandleMouseDoubleClick(ByVal e As MouseEventArgs)
        Dim slot As ItemSlot = HitTestItem(e, Nothing)
        If slot IsNot Nothing Then
            OnItemDoubleClick(New ItemMouseArgs(e, slot))
        End If
    End Sub

    Protected Overridable Sub OnItemDoubleClick(ByVal e As ItemMouseArgs)
    End Sub

    Public Overridable Sub HandleMouseWheel(ByVal e As MouseEventArgs)
        Dim slot As ItemSlot = HitTestItem(e, Nothing)
        If slot IsNot Nothing Then
            OnItemMouseWheel(New ItemMouseArgs(e, slot))
        End If
    End Sub

    Protected Overridable Sub OnItemMouseWheel(ByVal e As ItemMouseArgs)
    End Sub

    Public Overridable Sub HandleMouseClick(ByVal e As MouseEventArgs)
        Dim slot As ItemSlot = HitTestItem(e, Nothing)
        If slot IsNot Nothing Then
            OnItemMouseClick(New ItemMouseArgs(e, slot))
        End If
    End Sub

    Protected Overridable Sub OnItemMouseClick(ByVal e As ItemMouseArgs)
    End Sub
#End Region

#Region "Slices"
    ''' <summary>
    ''' One item in the bar: its host-coordinate bounds, an optional brush, bitmap set or animation
    ''' to draw, and a single State value that backs both IsEnabled and IsVisible.
    ''' </summary>
    Public NotInheritable Class ItemSlot
        Public Index As Integer
        Public Bounds As Rectangle
        ''' <summary>
        ''' Shrinks the area filled by Background in RenderBackground; hit testing ignores it.
        ''' </summary>
        Public ItemPadding As Padding = New Padding(0)
        ''' <summary>
        ''' Indexed by state in OnPaint: 0 Neutral, 1 Pressed, 2 Disabled. When UseBitmapBackground
        ''' is set, Images(0) is drawn into the back buffer instead.
        ''' </summary>
        Public Images() As Bitmap
        Public UseBitmapBackground As Boolean
        Public IsSelectable As Boolean = True
        Public Background As Brush
        Public Animation As FileServices.AlbumArtRenderer
        Public State As SlotState
        Public Tooltip As String

        Public Function GetLocation() As Point
            Return Bounds.Location
        End Function

        Public Function GetSize() As Size
            Return Bounds.Size
        End Function

        Public Function GetLeft() As Integer
            Return Bounds.Left
        End Function

        Public Function GetTop() As Integer
            Return Bounds.Top
        End Function

        Public Function GetWidth() As Integer
            Return Bounds.Width
        End Function

        Public Function GetHeight() As Integer
            Return Bounds.Height
        End Function

        Public Function GetRight() As Integer
            Return Bounds.Right
        End Function

        ''' <summary>
        ''' Extra hit-test margin on each side; only positive values are applied.
        ''' </summary>
        Public VerticalInflate, HorizontalInflate As Integer

        Public Function IsEnabled() As Boolean
            ' Enabled means any state except Invisible; Disabled and Pressed slots still count as
            ' enabled.
            Return State <> SlotState.Invisible
        End Function

        Public Sub SetEnabled(ByVal value As Boolean)
            If value <> IsEnabled() Then
                ' Enabling moves Invisible to Neutral; disabling moves any other state, including
                ' Pressed and Disabled, to Invisible.
                If State = SlotState.Invisible Then
                    State = SlotState.Neutral
                Else : State = SlotState.Invisible
                End If
            End If
        End Sub

        Public Function IsVisible() As Boolean
            Return State <> SlotState.Disabled
        End Function

        Public Sub SetVisible(ByVal value As Boolean)
            If value <> IsVisible() Then
                ' Because both flags share State, SetVisible(False) on an Invisible slot moves it
                ' to Disabled, which IsEnabled then reports as True.
                If State = SlotState.Disabled Then
                    State = SlotState.Neutral
                Else : State = SlotState.Disabled
                End If
            End If
        End Sub

        Public Function HasSecondImage() As Boolean
            ' Checks length and Nothing together, so a one-element array or a Nothing second entry
            ' counts as no second image.
            Return Images IsNot Nothing AndAlso Images.Length > 1 AndAlso Images(1) IsNot Nothing
        End Function
    End Class
#End Region

#Region "Event Args"
    ''' <summary>
    ''' Mouse event arguments carrying the slot found by hit testing; button, clicks, coordinates
    ''' and wheel delta are copied from the original event, so X and Y stay in host coordinates.
    ''' </summary>
    Protected NotInheritable Class ItemMouseArgs
        Inherits MouseEventArgs
        Public ReadOnly Slot As ItemSlot

        Public Sub New(ByVal e As MouseEventArgs, ByVal itemSlot As ItemSlot)
            MyBase.New(e.Button, e.Clicks, e.X, e.Y, e.Delta)
            Slot = itemSlot
        End Sub
    End Class
#End Region
End Class

''' <summary>
''' One piece of text with an optional playback time; instances sort by that time through CompareTo.
''' </summary>
Friend Structure TextEntry
    Implements IComparable(Of TextEntry)
    Public Offset As Integer
    Public Line, Column As UShort
    Public Source As PlaybackTime
    Public Text As String

    ''' <summary>
    ''' Source is left at its default value.
    ''' </summary>
    Public Sub New(ByVal value As String)
        Text = value
    End Sub

    Public Sub New(ByVal time As PlaybackTime, ByVal value As String)
        Source = time
        ' value must not be Nothing here. The IndexOfAny check skips the three Replace calls when
        ' no full-width quotation mark, full-width apostrophe or full-width comma is present.
        If value.IndexOfAny(New Char() {ChrW(&HFF02), ChrW(&HFF07), "，"c}) >= 0 Then value = value.Replace(ChrW(&HFF07), "'"c).Replace(ChrW(&HFF02), """"c).Replace("，"c, ","c) 'this is to prevent things like Beatles' A Hard Day's Night to become Beatles＇ A Hard Day＇s Night
        Text = value
    End Sub

    Public Function CompareTo(ByVal other As TextEntry) As Integer Implements IComparable(Of TextEntry).CompareTo
        ' Ascending by milliseconds: an entry at 1500 compared with one at 1200 returns 300, so it
        ' sorts after.
        Return Me.Source._milliseconds - other.Source._milliseconds
    End Function
End Structure

''' <summary>
''' Plain holder of four edge values and a list of FileOperationError items, with no logic of its
''' own.
''' </summary>
Friend NotInheritable Class LayoutInfo
    Public Left, Top, Right, Bottom As Integer
    Public Items As List(Of FileOperationError)
End Class
