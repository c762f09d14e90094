''' <summary>
''' Holds an integer pair whose Start is fixed after construction while End stays writable.
''' </summary>
Friend NotInheritable Class IntRange
    Public ReadOnly Start As Integer
    Public [End] As Integer

    Public Sub New(ByVal startValue As Integer, ByVal endValue As Integer)
        Start = startValue
        [End] = endValue
    End Sub
End Class
