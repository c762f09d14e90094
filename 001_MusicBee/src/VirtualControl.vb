''' <summary>
''' A button that a panel paints and hit-tests itself (the mini player's buttons): where it sits,
''' whether it is shown and enabled, and its icon for the normal, disabled and highlighted state.
''' A structure, so an array of them needs no instances; a new one is visible.
''' </summary>
Friend Structure VirtualControl
    Public Bounds As Rectangle
    Public Enabled As Boolean
    Private hidden As Boolean
    Private defaultIcon As Bitmap
    Private disabledIcon As Bitmap
    Private highlightIcon As Bitmap

    Public Property Visible As Boolean
        Get
            Return Not hidden
        End Get
        Set(value As Boolean)
            hidden = Not value
        End Set
    End Property

    Public ReadOnly Property Location As Point
        Get
            Return Bounds.Location
        End Get
    End Property

    Public ReadOnly Property Left As Integer
        Get
            Return Bounds.Left
        End Get
    End Property

    Public ReadOnly Property Top As Integer
        Get
            Return Bounds.Top
        End Get
    End Property

    Public ReadOnly Property Right As Integer
        Get
            Return Bounds.Right
        End Get
    End Property

    Public ReadOnly Property Bottom As Integer
        Get
            Return Bounds.Bottom
        End Get
    End Property

    ''' <summary>
    ''' A missing disabled or highlighted icon falls back to the normal one.
    ''' </summary>
    Public Sub SetIcons(normal As Bitmap, disabled As Bitmap, highlighted As Bitmap)
        defaultIcon = normal
        disabledIcon = disabled
        highlightIcon = highlighted
    End Sub

    ''' <summary>
    ''' The icon to paint: the disabled one while not enabled, else the highlighted one while the
    ''' mouse is over it, else the normal one.
    ''' </summary>
    Default Public ReadOnly Property Item(highlight As Boolean) As Bitmap
        Get
            If Not Enabled Then Return If(disabledIcon, defaultIcon)
            If highlight Then Return If(highlightIcon, defaultIcon)
            Return defaultIcon
        End Get
    End Property
End Structure
