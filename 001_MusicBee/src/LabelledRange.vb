''' <summary>
''' Plain holder for a labelled span with position, start, end and duration values, and a position
''' list that starts empty.
''' </summary>
Friend NotInheritable Class LabelledRange

    Public Label As String
    Public Position As Integer
    Public Start As UInteger
    Public [End] As UInteger
    Public Duration As UInteger
    Public Items As List(Of PositionInfo)

    Public Sub New()
        Me.Items = New List(Of PositionInfo)()
    End Sub

End Class
