''' <summary>
''' Holds a relative span as an amount plus a unit of hours, days, weeks or months, and turns it
''' into a start date counting back from now. The text form is the amount followed by one unit
''' letter. Parsing ignores the letter's case and rejects empty text, other letters or a non-integer
''' amount; the string constructor throws ArgumentException for such text. ToString writes the
''' amount and the lowercased first letter of the unit name. Hours count back from the current
''' moment, while days, weeks and months count back from today's midnight, so "1d" starts at
''' yesterday's midnight. Any other unit gives Date.MinValue.
''' </summary>
Friend Structure RelativeTime
    Public Amount As Integer
    Public Unit As DateSpanPeriod
    Public Sub New(value As String)
        Dim result As RelativeTime
        If Not TryParse(value, result) Then Throw New ArgumentException
        Me.Amount = result.Amount
        Me.Unit = result.Unit
    End Sub
    Public Sub New(amount As Integer, units As DateSpanPeriod)
        Me.Amount = amount
        Me.Unit = units
    End Sub
    Public Function GetStartDate() As Date
        Dim start As Date
        Select Case Me.Unit
            Case DateSpanPeriod.Hour
                start = Date.Now.AddHours(-Me.Amount)
            Case DateSpanPeriod.Day
                Dim startOfDay As Date = Date.Now
                startOfDay = startOfDay.Date
                start = startOfDay.AddDays(-Me.Amount)
            Case DateSpanPeriod.Week
                Dim startOfDay As Date = Date.Now
                startOfDay = startOfDay.Date
                start = startOfDay.AddDays(-Me.Amount * 7)
            Case DateSpanPeriod.Month
                Dim startOfDay As Date = Date.Now
                startOfDay = startOfDay.Date
                start = startOfDay.AddMonths(-Me.Amount)
            Case Else
                start = Date.MinValue
        End Select
        Return start
    End Function
    Public Function GetEndOfToday() As Date
        Dim temp As Date = Date.Now
        temp = temp.Date.AddDays(1)
        Return temp.AddSeconds(-1)
    End Function
    Public Shared Function TryParse(value As String, ByRef result As RelativeTime) As Boolean
        If String.IsNullOrEmpty(value) Then Return False
        Select Case Char.ToLower(value(value.Length - 1))
            Case "h"c
                result.Unit = DateSpanPeriod.Hour
            Case "d"c
                result.Unit = DateSpanPeriod.Day
            Case "w"c
                result.Unit = DateSpanPeriod.Week
            Case "m"c
                result.Unit = DateSpanPeriod.Month
            Case Else
                Return False
        End Select
        If Int32.TryParse(value.Substring(0, value.Length - 1), result.Amount) = False Then Return False
        Return True
    End Function
    Public Overrides Function ToString() As String
        Return Me.Amount.ToString & Char.ToLower(Me.Unit.ToString.Chars(0))
    End Function
End Structure
