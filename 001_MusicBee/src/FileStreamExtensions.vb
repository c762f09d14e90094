Imports System.Runtime.CompilerServices

Friend Module FileStreamExtensions

    ''' <summary>
    ''' Writes the stream's buffers through to the disc, not only to the system's cache.
    ''' </summary>
    <Extension>
    Public Sub FlushToDisc(stream As IO.FileStream)
        stream.Flush(True)
    End Sub

End Module
