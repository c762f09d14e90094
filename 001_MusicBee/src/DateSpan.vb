''' <summary>
''' Holds a relative time span such as `2d` as a count plus a unit. It parses from and formats to
''' that short text form and yields a date window that ends at the close of today. `DateFrom`
''' depends on the unit: hours count back from the current moment, while days, weeks and months
''' count back from today's midnight. `DateTo` ignores the span entirely.
''' </summary>
Friend Structure DateSpan

    Public Span As Integer
    Public Period As DateSpanPeriod

    Public Sub New(value As String)

        ' Invalid text makes this constructor throw `ArgumentException`, unlike `TryParse`.
        Dim result As DateSpan = Nothing
        If DateSpan.TryParse(value, result) Then
            Me.Span = result.Span
            Me.Period = result.Period
        Else
            Throw New ArgumentException()
        End If
    End Sub

    Public Sub New(span As Integer, period As DateSpanPeriod)

        Me.Span = span
        Me.Period = period
    End Sub

    Public ReadOnly Property DateFrom As Date
        Get
            Select Case Me.Period
                Case DateSpanPeriod.Hour
                    Return Date.Now.AddHours(-Me.Span)
                Case DateSpanPeriod.Day
                    ' For example, `1d` read at 15:00 gives yesterday at 00:00, while `1h` gives
                    ' 14:00 today.
                    Return Date.Now.Date.AddDays(-Me.Span)
                Case DateSpanPeriod.Week
                    Return Date.Now.Date.AddDays(-Me.Span * 7)
                Case DateSpanPeriod.Month
                    Return Date.Now.Date.AddMonths(-Me.Span)
            End Select

            ' An unlisted period yields `Date.MinValue`.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property DateTo As Date
        Get
            ' Always today at 23:59:59, one second before the next midnight.
            Return Date.Now.Date.AddDays(1).AddSeconds(-1)
        End Get
    End Property

    ''' <summary>
    ''' Try parsing.
    ''' The string to parse is expected to be of the format Span-Period. For example, '1w', '2d' or '4h'.
    ''' </summary>
    ''' <param name="s">The string to parse</param>
    ''' <param name="result">Where the result will be placed</param>
    Public Shared Function TryParse(s As String, ByRef result As DateSpan) As Boolean

        If String.IsNullOrEmpty(s) Then
            Return False
        End If

        ' Only the last character chooses the unit, case-insensitively. Everything before it must
        ' be an integer.
        Select Case Char.ToLower(s.Last())
            Case "h"c
                result.Period = DateSpanPeriod.Hour
            Case "d"c
                result.Period = DateSpanPeriod.Day
            Case "w"c
                result.Period = DateSpanPeriod.Week
            Case "m"c
                result.Period = DateSpanPeriod.Month
            Case Else
                Return False
        End Select

        ' Input such as `w` leaves an empty number and fails. `-1d` parses with a negative span.
        ' On failure, `result.Period` may already have been set.
        Return Integer.TryParse(s.Substring(0, s.Length - 1), result.Span)
    End Function

    Public Overrides Function ToString() As String
        ' The lowercased first letter of the enum name (`h`, `d`, `w`, `m`) round-trips through
        ' `TryParse`, so `2` weeks gives `2w`.
        Return Me.Span.ToString() & Char.ToLower(Me.Period.ToString().First())
    End Function
End Structure
