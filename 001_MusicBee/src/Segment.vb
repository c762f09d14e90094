''' <summary>
''' Labelled time span whose GetEnd computes the end time by adding Extent.Milliseconds to the
''' offset's millisecond count.
''' </summary>
Friend Structure Segment
    Public Offset As PlaybackTime
    Public Label As String
    Public Extent As Duration

    Public Sub New(ByVal start As PlaybackTime, ByVal text As String, ByVal length As Duration)
        Me.Offset = start
        Me.Label = text
        Me.Extent = length
    End Sub

    Public Function GetEnd() As PlaybackTime
        Return New PlaybackTime(Me.Offset._milliseconds + Me.Extent.Milliseconds)
    End Function

End Structure
