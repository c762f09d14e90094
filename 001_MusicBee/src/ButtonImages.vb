' Holds the bitmaps and bounds for one player control. The frames are a jagged array in which each
' frame holds images indexed by ImageSlot, and a ChannelState array whose Revision values give
' left, top, right and bottom. The constructor pads two-entry region arrays to four and fills
' missing slot 1 and 2 images from slot 0. CopyFrames then keeps a second set of arrays
' referencing the unscaled bitmaps. ScaleRegions and ScaleFrames resize bounds and images by
' DisplayScale.ScaleFactor, and ScaleFrames reads its sources from that saved copy. Layout code
' reads sizes through GetOffset, which special-cases TrackRating and, under some display settings,
' ScrobbleButton.
Imports System.Drawing.Imaging

Friend NotInheritable Class ButtonImages
    Public Kind As ControlId
    Public SecondaryKind As ControlId
    ''' <summary>
    ''' Revision of entries 0 to 3 holds left, top, right and bottom as inclusive coordinates. The
    ''' getters and setters index it directly, so it needs at least four entries.
    ''' </summary>
    Public _regions As ChannelState()
    Public _columns As Integer
    Public _rows As Integer
    Public _isAnimated As Boolean
    Public _level As Single
    Public _isMirrored As Boolean
    Public _isFrozen As Boolean
    ''' <summary>
    ''' Per-frame copies of the arrays in _frames that share the same Bitmap objects; ScaleFrames
    ''' uses them as the unscaled source.
    ''' </summary>
    Public _scaledFrames As Bitmap()()
    ''' <summary>
    ''' Selects which frame GetImage and SetImage use; nothing in this class changes it after
    ''' construction.
    ''' </summary>
    Public _frameIndex As Integer
    ''' <summary>
    ''' Divisor in the target size of ScaleFrames; for example, 2.0 halves a source dimension before
    ''' DisplayScale.ScaleFactor is applied.
    ''' </summary>
    Public _scaleFactor As Double = 1.0
    Private _frames As Bitmap()()

    Public Sub New(ByVal controlKind As ControlId)
        Me.Kind = controlKind
    End Sub

    Public Sub New(ByVal controlKind As ControlId, ByVal regions As ChannelState(), ByVal frames As Bitmap()(), ByVal secondaryControl As ControlId, ByVal isFrozen As Boolean, Optional ByVal columns As Integer = 0, Optional ByVal rows As Integer = 0, Optional ByVal isMirrored As Boolean = False, Optional ByVal isAnimated As Boolean = False)
        Me.Kind = controlKind
        Me.SecondaryKind = secondaryControl
        ' Array.Resize allocates a new array and rebinds the local parameter, so the caller's
        ' two-entry array stays as it was. The added right and bottom entries get agly set to
        ' ControlId.None.
        If regions.Length = 2 Then
            Array.Resize(regions, 4)
            regions(2).agly = ControlId.None
            regions(3).agly = ControlId.None
        End If
        _regions = regions
        _frameIndex = 0
        _frames = frames
        If _frames IsNot Nothing Then
            For i As Integer = 0 To _frames.Length - 1
                ' Slots 1 and 2 fall back to the slot 0 bitmap, so one Bitmap object can sit in
                ' several slots, and ScaleFrames detects and keeps that sharing. Each frame array
                ' needs at least three entries here.
                If _frames(i)(1) Is Nothing Then
                    _frames(i)(1) = _frames(i)(0)
                End If
                If _frames(i)(2) Is Nothing Then
                    _frames(i)(2) = _frames(i)(0)
                End If
            Next
            CopyFrames()
        End If
        _isFrozen = isFrozen
        _columns = columns
        _rows = rows
        _isMirrored = isMirrored
        _isAnimated = isAnimated
    End Sub

    Private Sub CopyFrames()
        ' Copies only the arrays, not the bitmaps. A later replacement in _frames leaves these
        ' entries alone, but a disposed bitmap is disposed in both places. A null frame stays
        ' Nothing.
        _scaledFrames = New Bitmap(_frames.Length - 1)() {}
        Dim i, j As Integer
        Dim source As Bitmap()
        For i = 0 To _frames.Length - 1
            source = _frames(i)
            If source IsNot Nothing Then
                _scaledFrames(i) = New Bitmap(source.Length - 1) {}
                For j = 0 To source.Length - 1
                    _scaledFrames(i)(j) = source(j)
                Next
            End If
        Next
    End Sub

    Public Function GetOffset(ByVal direction As ChannelMode2) As Integer
        Dim bmp As Bitmap
        ' The rating control steps by star size, and horizontal steps overlap by 4 pixels. For
        ' example, a star 16 pixels wide gives 12 for Right and -12 for Left.
        If Kind = ControlId.TrackRating Then
            Select Case direction
                Case ChannelMode2.Right
                    Return RatingControl.StarSize.Width - 4
                Case ChannelMode2.Left
                    Return -(RatingControl.StarSize.Width - 4)
                Case ChannelMode2.Down
                    Return RatingControl.StarSize.Height
                Case ChannelMode2.Up
                    Return -RatingControl.StarSize.Height
            End Select
        ElseIf Kind <> ControlId.ScrobbleButton OrElse BarImageRenderer.CompactLayout OrElse Not BarImageRenderer.DisplayConfig.xxs OrElse SettingsHub.PlayerControlSettings.ShowLastFm Then
            bmp = GetImage(ImageSlot.Normal)
            If bmp IsNot Nothing Then
                Select Case direction
                    Case ChannelMode2.Right
                        Return bmp.Width
                    Case ChannelMode2.Left
                        Return -bmp.Width
                    Case ChannelMode2.Down
                        Return bmp.Height
                    Case ChannelMode2.Up
                        Return -bmp.Height
                End Select
            End If
        End If
        Return 0
    End Function

    Public Function GetSize() As Size
        Return New Size(GetOffset(ChannelMode2.Right), GetOffset(ChannelMode2.Down))
    End Function

    Public Function GetLocation() As Point
        Return New Point(GetLeft(), GetTop())
    End Function

    Public Function GetBoundsSize() As Size
        ' Coordinates are inclusive, hence the +1; for example, left 10 and right 29 give a width
        ' of 20.
        Return New Size(GetRight() - GetLeft() + 1, GetBottom() - GetTop() + 1)
    End Function

    Public Function GetBounds() As Rectangle
        Return New Rectangle(GetLeft(), GetTop(), GetRight() - GetLeft() + 1, GetBottom() - GetTop() + 1)
    End Function

    Public Function GetLeft() As Integer
        Return _regions(0).Revision
    End Function

    Public Sub SetLeft(ByVal value As Integer)
        _regions(0).Revision = value
    End Sub

    Public Function GetRight() As Integer
        Return _regions(2).Revision
    End Function

    Public Sub SetRight(ByVal value As Integer)
        _regions(2).Revision = value
    End Sub

    Public Function GetTop() As Integer
        Return _regions(1).Revision
    End Function

    Public Sub SetTop(ByVal value As Integer)
        _regions(1).Revision = value
    End Sub

    Public Function GetBottom() As Integer
        Return _regions(3).Revision
    End Function

    Public Sub SetBottom(ByVal value As Integer)
        _regions(3).Revision = value
    End Sub

    Public Function GetWidth() As Integer
        Return GetRight() - GetLeft() + 1
    End Function

    Public Function GetHeight() As Integer
        Return GetBottom() - GetTop() + 1
    End Function

    Public Function GetFrameCount() As Integer
        Return _frames.Length
    End Function

    Public Function GetImage(ByVal slot As ImageSlot) As Bitmap
        ' Reads from the frame at _frameIndex, where the slot's enum value is the index into that
        ' frame's array.
        Return _frames(_frameIndex)(CInt(slot))
    End Function

    Public Sub SetImage(ByVal slot As ImageSlot, ByVal bitmap As Bitmap)
        _frames(_frameIndex)(CInt(slot)) = bitmap
    End Sub

    Public Function GetImageAt(ByVal index As Integer, ByVal slot As ImageSlot) As Bitmap
        Return _frames(index)(CInt(slot))
    End Function

    Public Sub SetImageAt(ByVal index As Integer, ByVal slot As ImageSlot, ByVal bitmap As Bitmap)
        _frames(index)(CInt(slot)) = bitmap
    End Sub

    Public Function GetFrame(ByVal index As Integer) As Bitmap()
        Return _frames(index)
    End Function

    Public Sub SetRegions(ByVal regions As ChannelState())
        If regions.Length = 2 Then
            Array.Resize(regions, 4)
            regions(2).agly = ControlId.None
            regions(3).agly = ControlId.None
        End If
        _regions = regions
    End Sub

    Public Sub DisposeFrames()
        If _frames IsNot Nothing Then
            ' Every slot is disposed and cleared, including slots that share the slot 0 bitmap.
            ' Because _frames ends up Nothing, frames must be set again before any method that
            ' indexes it.
            For i As Integer = _frames.Length - 1 To 0 Step -1
                For j As Integer = _frames(i).Length - 1 To 0 Step -1
                    If _frames(i)(j) IsNot Nothing Then
                        _frames(i)(j).Dispose()
                        _frames(i)(j) = Nothing
                    End If
                Next
            Next
            _frames = Nothing
        End If
    End Sub

    Public Sub ClearFrames()
        ' Erases each bitmap in place to transparent pixels and keeps the bitmaps and their sizes.
        For i As Integer = _frames.Length - 1 To 0 Step -1
            For j As Integer = _frames(i).Length - 1 To 0 Step -1
                If _frames(i)(j) IsNot Nothing Then
                    Using g As Graphics = Graphics.FromImage(_frames(i)(j))
                        g.Clear(Color.Transparent)
                    End Using
                End If
            Next
        Next
    End Sub

    Public Sub SetFrames(ByVal frames As Bitmap()())
        ' Unlike AddFrame and CreateFrames, this leaves _scaledFrames as it was, so ScaleFrames
        ' still scales from the earlier bitmaps.
        _frames = frames
    End Sub

    Public Sub AddFrame(ByVal frame As Bitmap())
        If _frames Is Nothing Then
            _frames = New Bitmap()() {frame}
            CopyFrames()
            Return
        End If
        Array.Resize(_frames, _frames.Length + 1)
        _frames(_frames.Length - 1) = frame
        If _scaledFrames Is Nothing Then
            CopyFrames()
        Else
            Array.Resize(_scaledFrames, _frames.Length)
            ' Array Clone is shallow, so the new entry holds the same bitmaps as the added frame,
            ' which is what CopyFrames would produce.
            _scaledFrames(_frames.Length - 1) = If(frame Is Nothing, Nothing, CType(frame.Clone(), Bitmap()))
        End If
    End Sub

    Public Sub SetFrame(ByVal index As Integer, ByVal frame As Bitmap())
        _frames(index) = frame
    End Sub

    Public Sub CreateFrames(ByVal count As Integer, ByVal size As Size)
        _frames = New Bitmap(count - 1)() {}
        For i As Integer = 0 To count - 1
            ' Creates three slots per frame, each a premultiplied 32-bit ARGB bitmap of the given
            ' size.
            _frames(i) = New Bitmap() {New Bitmap(size.Width, size.Height, PixelFormat.Format32bppPArgb), New Bitmap(size.Width, size.Height, PixelFormat.Format32bppPArgb), New Bitmap(size.Width, size.Height, PixelFormat.Format32bppPArgb)}
        Next
        CopyFrames()
    End Sub

    Public Sub ScaleRegions()
        For i As Integer = 0 To _regions.Length - 1
            ' The stored values are overwritten, so each call scales again, and CInt rounds half
            ' to even. For example, Revision 10 at a factor of 1.25 becomes 12.
            _regions(i).Index = CInt(_regions(i).Index * DisplayScale.ScaleFactor)
            _regions(i).Revision = CInt(_regions(i).Revision * DisplayScale.ScaleFactor)
        Next
    End Sub

    Public Sub ScaleFrames()
        Dim j As Integer
        Dim frame, source As Bitmap()
        For i As Integer = _frames.Length - 1 To 0 Step -1
            frame = _frames(i)
            If frame.Length > 0 Then
                Dim k, m As Integer
                Dim original As Bitmap
                Dim isShared As Boolean()
                ' At a factor of 1.0 no bitmap is resized; each bitmap only gets DisplayScale.Dpi
                ' as its resolution.
                If DisplayScale.ScaleFactor = 1.0F Then
                    For k = 0 To frame.Length - 1
                        If frame(k) IsNot Nothing Then
                            frame(k).SetResolution(DisplayScale.Dpi, DisplayScale.Dpi)
                        End If
                    Next
                Else
                    source = _scaledFrames(i)
                    ' Records which slots held the same Bitmap as slot 0 before scaling, because
                    ' frame(0) has already been replaced by the time those slots are reached.
                    isShared = New Boolean(source.Length - 1) {}
                    For m = 1 To source.Length - 1
                        isShared(m) = source(m) Is source(0)
                    Next
                    For j = 0 To frame.Length - 1
                        If frame(j) IsNot Nothing AndAlso source(j) IsNot Nothing Then
                            If j > 0 AndAlso isShared(j) Then
                                ' Slot 0 is handled first, so a shared slot picks up the new
                                ' bitmap instead of resizing a second copy.
                                frame(j) = frame(0)
                            Else
                                original = source(j)
                                ' Sizes come from the unscaled source, so repeated calls don't
                                ' compound. For example, a 32-pixel-wide source with ScaleFactor
                                ' 1.5 targets 48 pixels when _scaleFactor is 1.0, or 24 when it is
                                ' 2.0.
                                frame(j) = ImageLoader.ezt(original, New Size(CInt(original.Width * DisplayScale.ScaleFactor / _scaleFactor), CInt(original.Height * DisplayScale.ScaleFactor / _scaleFactor)))
                            End If
                        End If
                    Next
                End If
            End If
        Next
    End Sub
End Class
