''' <summary>
''' Pairs a batch name with a growable list of paths and Long values.
''' </summary>
Friend NotInheritable Class FileBatch
    Public ReadOnly BatchName As String
    Public ReadOnly PendingFiles As New List(Of KeyValuePair(Of FilePath2, Long))

    Public Sub New(name As String)
        BatchName = name
    End Sub
End Class
