''' <summary>
''' Holds one caption-bar button's bounds, name, visibility flag and three images, and picks the
''' image to draw from whether the window frame is active and, optionally, highlighted. Because it
''' is a structure, setters change only the copy they are called on.
''' </summary>
Friend Structure TitleBarButton
    Public IsFrameActive As Boolean
    Public Bounds As Rectangle
    Public Images As Bitmap()
    Public Name As String
    Private isHidden As Boolean

    Public Function GetX() As Integer
        Return Bounds.X
    End Function

    Public Sub SetX(value As Integer)
        Bounds.X = value
    End Sub

    Public Function GetY() As Integer
        Return Bounds.Y
    End Function

    Public Sub SetY(value As Integer)
        Bounds.Y = value
    End Sub

    Public Function GetLocation() As Point
        Return Bounds.Location
    End Function

    Public Function GetSize() As Size
        Return Bounds.Size
    End Function

    Public Function GetWidth() As Integer
        Return Bounds.Width
    End Function

    Public Function GetHeight() As Integer
        Return Bounds.Height
    End Function

    Public Function GetLeft() As Integer
        Return Bounds.Left
    End Function

    Public Function GetRight() As Integer
        Return Bounds.Right
    End Function

    Public Function GetTop() As Integer
        Return Bounds.Top
    End Function

    Public Function GetBottom() As Integer
        Return Bounds.Bottom
    End Function

    Public Function GetVisible() As Boolean
        Return Not isHidden
    End Function

    Public Sub SetHidden(value As Boolean)
        isHidden = Not value
    End Sub

    Public Function GetImage() As Bitmap
        ' Slot 0 serves an active frame and slot 1 an inactive one, so the highlighted slot is
        ' never returned here.
        Return Images(If(IsFrameActive, 0, 1))
    End Function

    Public Function GetImage(highlighted As Boolean) As Bitmap
        ' An inactive frame gives slot 1 whatever highlighted is, while an active frame gives slot
        ' 2 when highlighted and slot 0 otherwise.
        Return Images(If(Not IsFrameActive, 1, If(highlighted, 2, 0)))
    End Function

    Public Sub SetImages(activeImage As Bitmap, inactiveImage As Bitmap, highlightedImage As Bitmap)
        ' Upper bound 2 makes three slots, and an existing array is reused and overwritten in
        ' place.
        If Images Is Nothing Then
            Images = New Bitmap(2) {}
        End If
        Images(0) = activeImage
        Images(2) = highlightedImage
        Images(1) = inactiveImage
    End Sub
End Structure
