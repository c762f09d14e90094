Partial Friend Module Win32

    Partial Public NotInheritable Class NativeIO

        Partial Public NotInheritable Class File

            ''' <summary>
            ''' The size and times of a file; a missing file gives Exists False.
            ''' </summary>
            Public Shared Function GetFileInformation(url As Url) As Media.FileInfo
                ' Every field other than those set below stays at its default, so a missing file
                ' reports Exists False, Length 0 and default times.
                Dim result As New Media.FileInfo
                Dim info As New IO.FileInfo(ToSystemPath(url.Location))
                If info.Exists Then
                    result.Exists = True
                    result.Length = info.Length
                    ' UTC times keep the stored values independent of the time zone.
                    result.DateCreated = info.CreationTimeUtc
                    result.DateModified = info.LastWriteTimeUtc
                End If
                Return result
            End Function

            ''' <summary>
            ''' Gives a file the times of fileInfo.
            ''' </summary>
            Public Shared Function SetFileInformation(url As Url, fileInfo As Media.FileInfo, suppressErrors As Boolean) As Boolean
                ' The creation time is written before the write time, so a failure in the second
                ' call leaves the creation time already changed. Without suppressErrors the
                ' exception reaches the caller, and the length is never applied.
                Try
                    Dim path As String = ToSystemPath(url.Location)
                    IO.File.SetCreationTimeUtc(path, fileInfo.DateCreated)
                    IO.File.SetLastWriteTimeUtc(path, fileInfo.DateModified)
                    Return True
                Catch When suppressErrors
                    Return False
                End Try
            End Function
        End Class
    End Class

End Module
