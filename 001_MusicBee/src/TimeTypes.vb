' Represents track time as whole milliseconds in two value types: Duration for lengths and gaps,
' and TimePoint for a position within the track. Subtracting or adding TimePoints gives a
' Duration, and both types convert implicitly to and from Integer, with TimePoint also converting
' from Long. TryParse reads text such as seconds, m:ss or m:ss.fff. The shared Duration.ToString
' formatting is reused by TimePoint to show remaining time, with unit words looked up through
' Localisation.GetTranslation.
#Region "Duration"

Friend Structure Duration
    'Used for measuring duration or distance between time points
    Public MilliSeconds As Integer

    Public Sub New(ByVal milliSeconds As Integer)
        Me.MilliSeconds = milliSeconds
    End Sub

    ''' <summary>
    ''' CInt raises OverflowException for a Long outside Integer range, which is about 24.8 days of
    ''' milliseconds.
    ''' </summary>
    Public Sub New(ByVal milliSeconds As Long)
        Me.MilliSeconds = CInt(milliSeconds)
    End Sub

    Public Shared ReadOnly Property Zero As Duration
        Get
            Return New Duration(0)
        End Get
    End Property

    ''' <summary>
    ''' Two and a half seconds, the time a quick web request may take.
    ''' </summary>
    Public Shared ReadOnly Property Ms2500 As Duration
        Get
            Return New Duration(2500)
        End Get
    End Property

    Public ReadOnly Property Seconds As Double
        Get
            ' Uses floating division, so 1500 ms gives 1.5.
            Return MilliSeconds / 1000
        End Get
    End Property

    Public Shared Function TryParse(ByVal value As String, ByRef result As Duration) As Boolean
        ' Accepts plain seconds, m:ss or h:mm:ss, and result is left unchanged whenever False is
        ' returned.
        Dim index = value.IndexOf(":"c)
        If index = -1 Then
            Dim x As Integer
            If Not Integer.TryParse(value, x) Then Return False
            ' Keeps x * 1000 inside Integer range; for example, "90" becomes 90,000 ms.
            If x > Integer.MaxValue \ 1000 OrElse x < Integer.MinValue \ 1000 Then Return False
            result.MilliSeconds = x * 1000
            Return True
        End If
        If value.IndexOf(":"c, index + 1) = -1 Then
            Dim t As TimeSpan
            ' Prefixing "0:" lets TimeSpan read m:ss as minutes and seconds, so "1:30" gives
            ' 90,000 ms. Minutes above 59 make TimeSpan fail, and the fields are then parsed by
            ' hand: "75:30" gives 75 * 60,000 + 30,000 = 4,530,000 ms.
            If Not TimeSpan.TryParse("0:" & value, t) Then
                Dim m As Integer
                If Not Integer.TryParse(value.Substring(0, index), m) Then Return False
                Dim s As Integer
                If Not Integer.TryParse(value.Substring(index + 1), s) Then Return False
                result = New Duration(m * 60000 + s * 1000)
            Else
                result.MilliSeconds = CInt(t.TotalMilliseconds)
            End If
        Else
            Dim t As TimeSpan
            ' Text with two or more colons goes straight to TimeSpan; for example, "1:02:03" gives
            ' 3,723,000 ms.
            If Not TimeSpan.TryParse(value, t) Then Return False
            result.MilliSeconds = CInt(t.TotalMilliseconds)
        End If
        Return True
    End Function

    Public Overrides Function ToString() As String
        Return ToString(MilliSeconds, TimeFormatFlags.None)
    End Function

    Public Overloads Function ToString(ByVal format As TimeFormatFlags) As String
        Return ToString(MilliSeconds, format)
    End Function

    ''' <summary>
    ''' Shared so that callers, TimePoint included, can format a raw millisecond count. Flags are
    ''' tested in the order AlwaysShowHours, Rounded, HoursFormat, and the first one set wins.
    ''' PadTo2Digits only widens the leading field, and ShowFraction appends milliseconds after any
    ''' branch.
    ''' </summary>
    Public Overloads Shared Function ToString(ByVal duration As Long, ByVal format As TimeFormatFlags) As String
        Dim hNumFormat As String
        If (format And TimeFormatFlags.PadTo2Digits) <> TimeFormatFlags.PadTo2Digits Then
            hNumFormat = "0"
        Else
            hNumFormat = "00"
        End If

        Dim s As String
        If (format And TimeFormatFlags.AlwaysShowHours) = TimeFormatFlags.AlwaysShowHours Then
            ' Example: 3,725,000 ms gives "1:02:05".
            s = (duration \ 3600000).ToString(hNumFormat) & ":" & ((duration \ 60000) Mod 60).ToString("00") & ":" & ((duration \ 1000) Mod 60).ToString("00")
        ElseIf (format And TimeFormatFlags.Rounded) = TimeFormatFlags.Rounded Then
            If (duration < 3600000) Then
                s = (duration / 60000).ToString("0.0") & " " & Localisation.GetTranslation("Main.msg.mins", "mins")
            ElseIf (duration < 86400000) Then
                ' Real division keeps one decimal, so 5,400,000 ms shows 1.5 followed by the
                ' translated hours word.
                s = (duration / 3600000).ToString("0.0") & " " & Localisation.GetTranslation("Main.msg.hours", "hours")
            Else
                s = (duration / 86400000).ToString("0.0") & " " & Localisation.GetTranslation("Main.msg.days", "days")
            End If
        ElseIf (format And TimeFormatFlags.HoursFormat) = TimeFormatFlags.HoursFormat Then
            If (duration < 3600000) Then
                s = ((duration \ 60000) Mod 60).ToString() & ":" & ((duration \ 1000) Mod 60).ToString("00")
            ElseIf (duration < 86400000) Then
                s = (duration \ 3600000).ToString(hNumFormat) & ":" & ((duration \ 60000) Mod 60).ToString("00") & ":" & ((duration \ 1000) Mod 60).ToString("00")
            Else
                ' A day or more shows days and then h:mm without seconds: 90,061,000 ms gives 1,
                ' the translated day suffix, then 1:01.
                s = (duration \ 86400000).ToString() & Localisation.GetTranslation("Main.msg.d ", "d ")
                ' duration is cut down to the part within the day, which leaves its Mod 1000
                ' unchanged for ShowFraction below.
                duration = duration Mod 86400000
                s &= (duration \ 3600000).ToString(hNumFormat) & ":" & ((duration \ 60000) Mod 60).ToString("00")
            End If
        Else
            ' The default is m:ss with unbounded minutes; for example, 3,725,000 ms gives "62:05".
            s = (duration \ 60000).ToString(hNumFormat) & ":" & ((duration \ 1000) Mod 60).ToString("00")
        End If
        If (format And TimeFormatFlags.ShowFraction) = TimeFormatFlags.ShowFraction Then
            Return s & "." & (duration Mod 1000).ToString("000")
        Else
            Return s
        End If
    End Function

    Public Shared Widening Operator CType(t As Duration) As Integer
        Return t.MilliSeconds
    End Operator

    Public Shared Widening Operator CType(t As Integer) As Duration
        Return New Duration(t)
    End Operator
End Structure

#End Region
#Region "TimePoint"

''' <summary>
''' Ordered, compared and subtracted through its millisecond field, and its operators also compare
''' directly with Integer and Long counts.
''' </summary>
Friend Structure TimePoint
    Implements IComparable(Of TimePoint)
    'Point in time relative to beginning of current track
    Public MilliSeconds As Integer

    Public Sub New(ByVal milliSeconds As Integer)
        Me.MilliSeconds = milliSeconds
    End Sub

    Public Sub New(ByVal milliSeconds As Long)
        Me.MilliSeconds = CInt(milliSeconds)
    End Sub

    Public Sub New(ByVal t As TimePoint)
        Me.MilliSeconds = t.MilliSeconds
    End Sub

    Public Sub New(ByVal t As Duration)
        Me.MilliSeconds = t.MilliSeconds
    End Sub

    Public Shared ReadOnly Property Zero As TimePoint
        Get
            Return New TimePoint(0)
        End Get
    End Property

    Public ReadOnly Property Seconds As Double
        Get
            Return MilliSeconds / 1000
        End Get
    End Property

    Public ReadOnly Property SecondsToInt As Integer
        Get
            ' Integer division truncates, so 1999 ms gives 1.
            Return MilliSeconds \ 1000
        End Get
    End Property

    Public ReadOnly Property Minutes As Double
        Get
            Return MilliSeconds / 60000
        End Get
    End Property

    Public Overloads Shared Function TryParse(ByVal value As String, ByRef result As TimePoint) As Boolean
        ' result stays Zero on every failure path.
        result = Zero
        Try
            Dim index = value.IndexOf(":"c)
            ' The text needs a colon or a dot, so a bare number is rejected, unlike in
            ' Duration.TryParse.
            If index = -1 AndAlso value.IndexOf(".") = -1 Then Return False
            Dim m As Integer                             'minutes
            ' With no colon, minutes are zero and index stays -1, so the seconds start at 0:
            ' "5.250" gives 5,250 ms.
            If index = -1 Then m = 0 Else If Not Integer.TryParse(value.Substring(0, index), m) Then Return False
            Dim dotIndex = value.IndexOf("."c, index + 1)  'the dot ends the seconds
            If dotIndex = -1 Then dotIndex = value.Length   'all in value after index is seconds
            Dim s As Integer
            If Not Integer.TryParse(value.Substring(index + 1, dotIndex - index - 1), s) Then Return False
            Dim fraction As Integer = 0
            ' A trailing dot with nothing after it leaves the fraction at 0, and the digits after
            ' the dot are added as milliseconds.
            If dotIndex < value.Length - 1 AndAlso Not Integer.TryParse(value.Substring(dotIndex + 1), fraction) Then Return False
            ' Example: "1:05.250" gives minutes 1, seconds 5 and fraction 250, which is 65,250 ms.
            result = New TimePoint(m * 60000 + s * 1000 + fraction)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the position/length text for display. A zero total shows "0:00:00", and totals under
    ''' one second or above 99:59 use h:mm:ss. With showRemainingTime, a total of at least one
    ''' second shows the remainder after a minus sign.
    ''' </summary>
    Public Overloads Function ToString(ByVal totalDuration As Duration, ByVal showRemainingTime As Boolean) As String
        If totalDuration.MilliSeconds = 0 Then Return "0:00:00"
        If totalDuration.MilliSeconds < 1000 OrElse totalDuration.MilliSeconds > 5999000 Then
            If Not showRemainingTime OrElse totalDuration.MilliSeconds < 1000 Then Return ToString(TimeFormatFlags.AlwaysShowHours)
            Return "-" & Duration.ToString(totalDuration.MilliSeconds - MilliSeconds, TimeFormatFlags.AlwaysShowHours)
        End If
        ' A position past the end shows the total on both sides instead of a time beyond it.
        If MilliSeconds > totalDuration.MilliSeconds Then
            Return totalDuration.ToString(TimeFormatFlags.None) & "/ " & totalDuration.ToString(TimeFormatFlags.None)
        End If
        If Not showRemainingTime Then
            Return ToString(TimeFormatFlags.None) & "/ " & totalDuration.ToString(TimeFormatFlags.None)
        Else
            ' The position is truncated to whole seconds first, so both sides add up to the total:
            ' at 61,700 of 200,000 ms the text is "1:01/ -2:19", since the remainder is 139,000
            ' ms.
            Dim t As New TimePoint(MilliSeconds \ 1000 * 1000)
            Return t.ToString(TimeFormatFlags.None) & "/ -" & Duration.ToString(totalDuration.MilliSeconds - t.MilliSeconds, TimeFormatFlags.None)
        End If
    End Function

    Public Overrides Function ToString() As String
        Return ToString(TimeFormatFlags.None)
    End Function

    ''' <summary>
    ''' Without AlwaysShowHours the text is m:ss with unbounded minutes, and with it the text is
    ''' h:mm:ss. ShowFraction adds three-digit milliseconds, so 65,250 gives "1:05.250".
    ''' </summary>
    Public Overloads Function ToString(ByVal format As TimeFormatFlags) As String
        Dim minSecText As String
        If (format And TimeFormatFlags.AlwaysShowHours) <> TimeFormatFlags.AlwaysShowHours Then
            minSecText = ((MilliSeconds \ 60000).ToString((If((format And TimeFormatFlags.PadTo2Digits) <> TimeFormatFlags.PadTo2Digits, "0", "00")))) + ":" + (((MilliSeconds \ 1000) Mod 60).ToString("00"))
        Else
            minSecText = (MilliSeconds \ 3600000).ToString((If((format And TimeFormatFlags.PadTo2Digits) <> TimeFormatFlags.PadTo2Digits, "0", "00"))) + ":" + (((MilliSeconds \ 60000) Mod 60).ToString("00")) + ":" + (((MilliSeconds \ 1000) Mod 60).ToString("00"))
        End If
        If (format And TimeFormatFlags.ShowFraction) <> TimeFormatFlags.ShowFraction Then
            Return minSecText
        End If
        Return (minSecText + "." + ((MilliSeconds Mod 1000).ToString("000")))
    End Function

    Public Shared Widening Operator CType(t As TimePoint) As Integer
        Return t.MilliSeconds
    End Operator

    Public Shared Widening Operator CType(t As TimePoint) As Long
        Return t.MilliSeconds
    End Operator

    Public Shared Widening Operator CType(t As Integer) As TimePoint
        Return New TimePoint(t)
    End Operator

    Public Shared Widening Operator CType(t As Long) As TimePoint
        Return New TimePoint(t)
    End Operator

    Public Shared Operator =(t1 As TimePoint, t2 As TimePoint) As Boolean
        Return (t1.MilliSeconds = t2.MilliSeconds)
    End Operator

    Public Shared Operator <>(t1 As TimePoint, t2 As TimePoint) As Boolean
        Return Not (t1.MilliSeconds = t2.MilliSeconds)
    End Operator

    Public Shared Operator <(t1 As TimePoint, t2 As TimePoint) As Boolean
        Return (t1.MilliSeconds < t2.MilliSeconds)
    End Operator

    Public Shared Operator <=(t1 As TimePoint, t2 As TimePoint) As Boolean
        Return (t1.MilliSeconds <= t2.MilliSeconds)
    End Operator

    ''' <summary>
    ''' The mixed overloads compare against a raw millisecond count without creating a TimePoint.
    ''' </summary>
    Public Shared Operator <=(t1 As TimePoint, t2 As Integer) As Boolean
        Return (t1.MilliSeconds <= t2)
    End Operator

    Public Shared Operator <=(t1 As Integer, t2 As TimePoint) As Boolean
        Return (t1 <= t2.MilliSeconds)
    End Operator

    ''' <summary>
    ''' The Integer field widens to Long, so a Long beyond Integer range still compares correctly.
    ''' </summary>
    Public Shared Operator <=(t1 As Long, t2 As TimePoint) As Boolean
        Return (t1 <= t2.MilliSeconds)
    End Operator

    Public Shared Operator >(t1 As TimePoint, t2 As TimePoint) As Boolean
        Return (t1.MilliSeconds > t2.MilliSeconds)
    End Operator

    Public Shared Operator >=(t1 As TimePoint, t2 As TimePoint) As Boolean
        Return (t1.MilliSeconds >= t2.MilliSeconds)
    End Operator

    Public Shared Operator >=(t1 As TimePoint, t2 As Integer) As Boolean
        Return (t1.MilliSeconds >= t2)
    End Operator

    Public Shared Operator >=(t1 As Integer, t2 As TimePoint) As Boolean
        Return (t1 >= t2.MilliSeconds)
    End Operator

    Public Shared Operator >=(t1 As Long, t2 As TimePoint) As Boolean
        Return (t1 >= t2.MilliSeconds)
    End Operator

    Public Shared Operator -(t1 As TimePoint, t2 As TimePoint) As Duration
        Return New Duration(t1.MilliSeconds - t2.MilliSeconds)
    End Operator

    ''' <summary>
    ''' The sum is returned as a Duration, just like the difference.
    ''' </summary>
    Public Shared Operator +(t1 As TimePoint, t2 As TimePoint) As Duration
        Return New Duration(t1.MilliSeconds + t2.MilliSeconds)
    End Operator

    ''' <summary>
    ''' Concatenation inserts the bare millisecond number, so "pos " &amp; a TimePoint of 1500 gives
    ''' "pos 1500", not a formatted time.
    ''' </summary>
    Public Shared Operator &(t1 As String, t2 As TimePoint) As String
        Return t1 + CStr(t2.MilliSeconds)
    End Operator

    Public Shared Operator &(t1 As TimePoint, t2 As String) As String
        Return CStr(t1.MilliSeconds) & t2
    End Operator

    Public Function CompareTo(t2 As TimePoint) As Integer Implements IComparable(Of TimePoint).CompareTo
        ' The sign of the difference gives the order, and zero means the points are equal.
        Return MilliSeconds - t2.MilliSeconds
    End Function
End Structure

#End Region
