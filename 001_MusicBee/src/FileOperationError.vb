''' <summary>
''' An immutable record of a failed file operation: its kind, path and message. ToString labels Scan
''' as a scan failure and every other kind as a move failure.
''' </summary>
Friend Structure FileOperationError
    Public ReadOnly Kind As FileOperationKind
    Public ReadOnly Path As FilePath2
    Public ReadOnly Message As String

    Public Sub New(ByVal operationKind As FileOperationKind, ByVal filePath As FilePath2, ByVal errorMessage As String)
        Kind = operationKind
        Path = filePath
        Message = errorMessage
    End Sub

    Public Overrides Function ToString() As String
        Return If(Kind = FileOperationKind.Scan, "file scan failed: ", "file move failed: ") & Path.ToString() & " - " & Message
    End Function

End Structure
