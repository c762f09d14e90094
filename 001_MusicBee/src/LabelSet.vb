''' <summary>
''' Holds one or more label strings, an optional tag object and an enabled flag. The array
''' constructors replace null entries with empty strings in the caller's own array, which is stored
''' as is. Enabled stays False unless the three-argument constructor sets it.
''' </summary>
Friend Structure LabelSet
    Public ReadOnly Labels() As String
    Public ReadOnly Tag As Object
    Public ReadOnly Enabled As Boolean

    Public Sub New(ByVal label As String)
        Labels = New String() {label}
    End Sub
    Public Sub New(ByVal label As String, ByVal data As Object)
        Labels = New String() {label}
        Tag = data
    End Sub
    Public Sub New(ByVal texts() As String)
        Labels = FixNulls(texts)
    End Sub
    Public Sub New(ByVal texts() As String, ByVal data As Object)
        Labels = FixNulls(texts)
        Tag = data
    End Sub
    Public Sub New(ByVal texts() As String, ByVal data As Object, ByVal isEnabled As Boolean)
        Labels = FixNulls(texts)
        Tag = data
        Enabled = isEnabled
    End Sub

    Private Function FixNulls(ByVal ms() As String) As String()
        For i As Integer = 0 To ms.Length - 1
            If ms(i) Is Nothing Then
                ms(i) = ""
            End If
        Next
        Return ms
    End Function

End Structure
