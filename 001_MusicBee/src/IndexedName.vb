''' <summary>
''' Pairs a fixed index with a label, which ToString returns. Callers can also set Source and
''' IsSelected.
''' </summary>
Friend NotInheritable Class IndexedName
    Public ReadOnly Index As Integer
    Public ReadOnly Label As String
    Public Source As AudioOutputMode
    Public IsSelected As Boolean

    Public Sub New(index As Integer, label As String)
        Me.Index = index
        Me.Label = label
    End Sub

    Public Overrides Function ToString() As String
        Return Me.Label
    End Function
End Class
