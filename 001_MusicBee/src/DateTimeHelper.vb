''' <summary>
''' Compares dates so that times on the same date less than one second apart count as equal. Parses
''' date text through a chain of looser attempts before giving up. The en-us culture that the later
''' attempts use is created the first time it is needed and kept in a shared field.
''' </summary>
Friend Class DateTimeHelper

    Private Shared americanSettings As System.Globalization.CultureInfo

    Public Shared Function IsEqual(ByVal dt1 As DateTime, ByVal dt2 As DateTime) As Boolean
        Return Compare(dt1, dt2) = 0
    End Function

    Public Shared Function Compare(ByVal dt1 As DateTime, ByVal dt2 As DateTime) As Integer
        If DateTime.Compare(dt1.Date, dt2.Date) < 0 Then
            Return -1
        ElseIf DateTime.Compare(dt1.Date, dt2.Date) > 0 Then
            Return 1
        Else
            ' Example: 10:00:00.2 and 10:00:00.9 are 0.7 s apart and compare equal, while 10:00:00
            ' against 10:00:01.5 gives -1. Times on different dates never reach this step.
            Dim timeDifference = dt1.TimeOfDay - dt2.TimeOfDay
            If Math.Abs(timeDifference.TotalSeconds) < 1 Then
                Return 0
            ElseIf timeDifference.TotalSeconds < 0 Then
                Return -1
            Else
                Return 1
            End If
        End If
    End Function

    Public Overloads Shared Function TryParse(ByVal s As String, ByRef value As DateTime) As Boolean
        If String.IsNullOrEmpty(s) Then Return False
        ' Four-character text is read only as a bare year, so "1999" becomes 1 January 1999. Any
        ' other four-character text fails without any date parsing.
        If s.Length = 4 Then
            Dim year As Integer
            If Not Integer.TryParse(s, year) OrElse year < 1 Then Return False
            value = New DateTime(year, 1, 1)
            Return True
        End If
        Dim parsed As DateTime
        If Not DateTime.TryParse(s, parsed) Then
            ' A comma at index 3 marks a leading day name, and the first four characters, the name
            ' and its comma, are removed.
            If s.Length > 4 AndAlso s(3) = "," Then
                s = s.Substring(4) 'e.g. "Wed, "
            End If
            If Not DateTime.TryParse(s, parsed) Then
                If s.Length < 4 Then Return False
                ' US rules are tried on the whole text first, for English month names when the
                ' current culture is another. The culture object is built once and kept.
                If americanSettings Is Nothing Then americanSettings = New System.Globalization.CultureInfo("en-us")
                If DateTime.TryParse(s, americanSettings, Globalization.DateTimeStyles.None, parsed) Then value = parsed : Return True
                ' Before the last attempts, the final three characters are cut off and parsing is
                ' tried again under the current culture.
                s = s.Substring(0, s.Length - 3)
                If Not DateTime.TryParse(s, parsed) Then
                    ' The last attempt uses month-first US rules, for when the current culture
                    ' reads day first.
                    If Not DateTime.TryParse(s, americanSettings, Globalization.DateTimeStyles.None, parsed) Then Return False
                End If
            End If
        End If
        value = parsed
        Return True
    End Function
End Class
