''' <summary>
''' Holds a Unix timestamp with text fields. ToDateTime adds the seconds to the Unix epoch and
''' returns a DateTime of unspecified kind.
''' </summary>
Friend Structure UnixTime
    Public UnixSeconds As Long
    Public Label As String
    Public Value As String
    Public Detail As String

    Public Function ToDateTime() As DateTime
        Return New DateTime(1970, 1, 1).AddSeconds(UnixSeconds)
    End Function

End Structure
