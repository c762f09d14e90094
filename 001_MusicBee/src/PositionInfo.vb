''' <summary>
''' Mutable record of an item index with an unsigned offset and length, filled in by its constructor
''' and exposed as public fields.
''' </summary>
Friend NotInheritable Class PositionInfo
    Public Index As Integer
    Public Offset As UInteger
    Public Length As UInteger
    Public Sub New(
                  itemIndex As Integer,
                  itemOffset As UInteger,
                  itemLength As UInteger)
        Index = itemIndex
        Offset = itemOffset
        Length = itemLength
    End Sub
End Class
