''' <summary>
''' Plain data holders with no logic: one groups a key, three state flags and a fixed slot array,
''' and CacheRecord stores a name, size, offset, flags, index and hit counters.
''' </summary>
Friend NotInheritable Class ArtworkSlotSet
    Public Key As TagSelectionKey
    Public IsLoaded As Boolean
    Public IsDirty As Boolean
    Public IsVisible As Boolean
    ''' <summary>
    ''' New ArtSlot(11) gives 12 slots, indices 0 to 11, each Nothing until assigned.
    ''' </summary>
    Public Slots As ArtSlot() = New ArtSlot(11) {}
End Class

Friend NotInheritable Class CacheRecord
    Public ScaleMethod As String
    Public Size As UInteger
    Public Offset As UInteger
    Public Flags As UInteger
    Public Index As Integer
    ''' <summary>
    ''' Left Nothing by the constructor.
    ''' </summary>
    Public Items As List(Of SortKey)
    Public Hits As Integer = 0
    Public Misses As Integer = 0

    ' -------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal name As String, ByVal size As UInteger, ByVal offset As UInteger, ByVal flags As UInteger, ByVal index As Integer)

        ScaleMethod = name
        Me.Size = size
        Me.Offset = offset
        Me.Flags = flags
        Me.Index = index
    End Sub
End Class
