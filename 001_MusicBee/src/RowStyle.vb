''' <summary>
''' Per-row formatting whose Clone copies the 11-element Flags array so clones never share flags,
''' though Font stays shared.
''' </summary>
Friend NotInheritable Class RowStyle
    Public Font As Font
    Public Indent As Integer
    Public Flags() As Boolean

    Public Sub New()
        ReDim Flags(10)
    End Sub

    Public Function Clone() As RowStyle
        Clone = DirectCast(MemberwiseClone(), RowStyle)
        Clone.Flags = CType(Flags.Clone(), Boolean())
    End Function
End Class
