''' <summary>
''' An immutable set of layout values: three sizes and five visibility flags, all read-only fields
''' assigned once in the constructor, so a changed layout needs a new instance.
''' </summary>
Friend NotInheritable Class LayoutOptions

    Public Sub New(width As Integer, height As Integer, margin As Integer, showHeader As Boolean, showFooter As Boolean,
            showBorder As Boolean, showGrid As Boolean, showScrollbar As Boolean)
        Me.Width = width
        Me.Height = height
        Me.Margin = margin

        Me.ShowHeader = showHeader
        Me.ShowFooter = showFooter
        Me.ShowBorder = showBorder
        Me.ShowGrid = showGrid
        Me.ShowScrollbar = showScrollbar
    End Sub

    Public ReadOnly Width As Integer
    Public ReadOnly Height As Integer
    Public ReadOnly Margin As Integer

    Public ReadOnly ShowHeader As Boolean
    Public ReadOnly ShowFooter As Boolean
    Public ReadOnly ShowBorder As Boolean
    Public ReadOnly ShowGrid As Boolean
    Public ReadOnly ShowScrollbar As Boolean

End Class
