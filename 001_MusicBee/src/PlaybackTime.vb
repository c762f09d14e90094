''' <summary>
''' Holds a playback position as a whole number of milliseconds and converts it to and from the text
''' the player shows. TryParse turns typed times such as "3:25" or "125:30" into a value.
''' FormatWithStyle renders it as m:ss, h:mm:ss or m:ss.fff, and FormatAgainst pairs the position
''' with a track Duration as "position/ total" or "position/ -remaining". Implicit conversions,
''' comparisons with Integer and Long, and the arithmetic operators all act on the raw millisecond
''' count, with + and - yielding a Duration rather than a position.
''' </summary>
Friend Structure PlaybackTime
  Implements IComparable(Of PlaybackTime)

  ''' <summary>
  ''' Raw position in milliseconds, read and written directly by every member; as an Integer it tops
  ''' out near 24.8 days.
  ''' </summary>
  Public _milliseconds As Integer

  Public Sub New(ByVal value As Integer)
    Me._milliseconds = value
  End Sub

  ''' <summary>
  ''' Narrows with CInt, so the Long must fit in an Integer; the Long-to-PlaybackTime widening
  ''' conversion goes through here too.
  ''' </summary>
  Public Sub New(ByVal value As Long)
    Me._milliseconds = CInt(value)
  End Sub

  Public Sub New(ByVal value As PlaybackTime)
    Me._milliseconds = value._milliseconds
  End Sub

  Public Sub New(ByVal value As Duration)
    Me._milliseconds = value.Milliseconds
  End Sub

  Public Shared Function Zero() As PlaybackTime
    Return New PlaybackTime(0)
  End Function

  Public Function TotalSeconds() As Double
    Return Me._milliseconds / 1000.0
  End Function

  ''' <summary>
  ''' Integer division truncates, so 61999 ms gives 61, not 62.
  ''' </summary>
  Public Function WholeSeconds() As Integer
    Return Me._milliseconds \ 1000
  End Function

  Public Function TotalMinutes() As Double
    Return Me._milliseconds / 60000.0
  End Function

  ''' <summary>
  ''' Returns False and leaves result untouched when parsing fails; text must not be Nothing, since
  ''' IndexOf is called on it directly.
  ''' </summary>
  Public Shared Function TryParse(ByVal text As String, ByRef result As PlaybackTime) As Boolean
    Dim success As Boolean
    Dim colonPos As Integer = text.IndexOf(":"c)
    Dim parsed As TimeSpan
    ' TimeSpan reads a bare number as days and "m:ss" as hours and minutes, so the text is first
    ' padded out to hours:minutes:seconds: "45" becomes "0:0:45".
    If colonPos = -1 Then
      text = "0:0:" & text
    ElseIf text.IndexOf(":"c, colonPos + 1) = -1 Then
      Dim minutes As Integer
      Integer.TryParse(text.Substring(0, colonPos), minutes)
      ' Minutes below 60 just gain a "0:" hours part ("3:25" becomes "0:3:25"). Larger counts are
      ' split into hours and minutes, so "125:30" becomes "2:5:30", which is 2 h 5 min 30 s. A
      ' non-numeric minutes part leaves minutes at 0 and takes the first branch.
      If minutes < 60 Then
        text = "0:" & text
      Else
        text = CStr(minutes \ 60) & ":" & CStr(minutes Mod 60) & text.Substring(colonPos)
      End If
    End If
    ' Text with two colons is passed through as typed; the parsed result must stay below
    ' Int32.MaxValue milliseconds to fit the field.
    If TimeSpan.TryParse(text, AppEnvironment.TimeCulture, parsed) AndAlso parsed.TotalMilliseconds < 2147483647.0 Then
      result = New PlaybackTime(CInt(parsed.TotalMilliseconds))
      success = True
    Else
      success = False
    End If
    Return success
  End Function

  ''' <summary>
  ''' Chooses a layout from the total length: zero, under a second or at least a day (86400000 ms),
  ''' a position beyond the end, plain elapsed, or elapsed with remaining time.
  ''' </summary>
  Public Function FormatAgainst(ByVal total As Duration, ByVal showRemaining As Boolean) As String
    Dim text As String
    If total.Milliseconds = 0 Then
      text = "0:00:00"
    ElseIf total.Milliseconds < 1000 OrElse total.Milliseconds >= 86400000 Then
      ' Only for totals of a day or more does showRemaining take effect in this branch, giving "-"
      ' plus the remaining time in Full style.
      If Not showRemaining OrElse total.Milliseconds < 1000 Then
        text = Me.FormatWithStyle(TimeFormat.Full)
      Else
        text = "-" & Duration.Format(total.Milliseconds - Me._milliseconds, TimeFormat.Full)
      End If
    ElseIf Me._milliseconds > total.Milliseconds Then
      ' A position past the end is shown as the total on both sides.
      text = total.Format(TimeFormat.Adaptive) & "/ " & total.Format(TimeFormat.Adaptive)
    ElseIf Not showRemaining Then
      text = Me.FormatWithStyle(TimeFormat.Adaptive) & "/ " & total.Format(TimeFormat.Adaptive)
    Else
      ' Elapsed time is floored to whole seconds before the remainder is taken from it, so both
      ' halves tick together: at 61750 ms of 180000 the left shows "1:01" and the remainder is
      ' worked from 119000.
      Dim rounded As New PlaybackTime((Me._milliseconds \ 1000) * 1000)
      text = rounded.FormatWithStyle(TimeFormat.Adaptive) & "/ -" & Duration.Format(CInt(New Duration(PlaybackService.NormalizeRemaining(total.Milliseconds - rounded._milliseconds))), TimeFormat.Adaptive)
    End If
    Return text
  End Function

  Public Overrides Function ToString() As String
    Return Me.FormatWithStyle(TimeFormat.Short)
  End Function

  Public Function FormatWithStyle(ByVal style As TimeFormat) As String
    Dim result As String
    Dim text As String
    ' Short and Precise always give m:ss with unbounded minutes, Adaptive does so only under an
    ' hour, and Full always adds hours: 3725000 ms is "62:05" in Short but "1:02:05" in Adaptive
    ' and Full.
    If style <> TimeFormat.Full AndAlso (style <> TimeFormat.Adaptive OrElse Me._milliseconds < 3600000) Then
      text = (Me._milliseconds \ 60000).ToString("0") & ":" & (Me._milliseconds \ 1000 Mod 60).ToString("00")
    Else
      text = (Me._milliseconds \ 3600000).ToString("0") & ":" & (Me._milliseconds \ 60000 Mod 60).ToString("00") & ":" & (Me._milliseconds \ 1000 Mod 60).ToString("00")
    End If
    ' Precise appends milliseconds to the m:ss form, so 65123 gives "1:05.123".
    If style <> TimeFormat.Precise Then
      result = text
    Else
      result = text & "." & (Me._milliseconds Mod 1000).ToString("000")
    End If
    Return result
  End Function

  Public Shared Widening Operator CType(ByVal value As PlaybackTime) As Integer
    Return value._milliseconds
  End Operator

  Public Shared Widening Operator CType(ByVal value As PlaybackTime) As Long
    Return value._milliseconds
  End Operator

  Public Shared Widening Operator CType(ByVal value As Integer) As PlaybackTime
    Return New PlaybackTime(value)
  End Operator

  Public Shared Widening Operator CType(ByVal value As Long) As PlaybackTime
    Return New PlaybackTime(value)
  End Operator

  Public Shared Operator =(ByVal left As PlaybackTime, ByVal right As PlaybackTime) As Boolean
    Return left._milliseconds = right._milliseconds
  End Operator

  Public Shared Operator <>(ByVal left As PlaybackTime, ByVal right As PlaybackTime) As Boolean
    Return Not (left._milliseconds = right._milliseconds)
  End Operator

  Public Shared Operator <(ByVal left As PlaybackTime, ByVal right As PlaybackTime) As Boolean
    Return left._milliseconds < right._milliseconds
  End Operator

  Public Shared Operator <=(ByVal left As PlaybackTime, ByVal right As PlaybackTime) As Boolean
    Return left._milliseconds <= right._milliseconds
  End Operator

  ''' <summary>
  ''' These mixed overloads compare a position with a plain Integer or Long millisecond count
  ''' without converting it first.
  ''' </summary>
  Public Shared Operator <=(ByVal left As PlaybackTime, ByVal right As Integer) As Boolean
    Return left._milliseconds <= right
  End Operator

  Public Shared Operator <=(ByVal left As Integer, ByVal right As PlaybackTime) As Boolean
    Return left <= right._milliseconds
  End Operator

  Public Shared Operator <=(ByVal left As Long, ByVal right As PlaybackTime) As Boolean
    Return left <= right._milliseconds
  End Operator

  Public Shared Operator >(ByVal left As PlaybackTime, ByVal right As PlaybackTime) As Boolean
    Return left._milliseconds > right._milliseconds
  End Operator

  Public Shared Operator >=(ByVal left As PlaybackTime, ByVal right As PlaybackTime) As Boolean
    Return left._milliseconds >= right._milliseconds
  End Operator

  Public Shared Operator >=(ByVal left As PlaybackTime, ByVal right As Integer) As Boolean
    Return left._milliseconds >= right
  End Operator

  Public Shared Operator >=(ByVal left As Integer, ByVal right As PlaybackTime) As Boolean
    Return left >= right._milliseconds
  End Operator

  Public Shared Operator >=(ByVal left As Long, ByVal right As PlaybackTime) As Boolean
    Return left >= right._milliseconds
  End Operator

  ''' <summary>
  ''' Both results are Durations; subtracting a later position from an earlier one gives a negative
  ''' length.
  ''' </summary>
  Public Shared Operator -(ByVal left As PlaybackTime, ByVal right As PlaybackTime) As Duration
    Return New Duration(left._milliseconds - right._milliseconds)
  End Operator

  Public Shared Operator +(ByVal left As PlaybackTime, ByVal right As PlaybackTime) As Duration
    Return New Duration(left._milliseconds + right._milliseconds)
  End Operator

  ''' <summary>
  ''' Concatenation inserts the raw millisecond count, not formatted time: "at " &amp; a 61500 ms
  ''' value gives "at 61500", whereas ToString gives "1:01".
  ''' </summary>
  Public Shared Operator &(ByVal text As String, ByVal value As PlaybackTime) As String
    Return text & CStr(value._milliseconds)
  End Operator

  Public Shared Operator &(ByVal value As PlaybackTime, ByVal text As String) As String
    Return CStr(value._milliseconds) & text
  End Operator

  ''' <summary>
  ''' Orders by the sign of the millisecond difference, matching the &lt; and &gt; operators.
  ''' </summary>
  Public Function CompareTo(ByVal other As PlaybackTime) As Integer Implements IComparable(Of PlaybackTime).CompareTo
    Return Me._milliseconds - other._milliseconds
  End Function

End Structure
