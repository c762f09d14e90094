' Immutable description of one row: its cell texts, an optional tag and a checked flag. The array
' constructors pass the values through GetValues, so Nothing cells become empty strings, while the
' single-value constructors store the value exactly as given.
Imports System.Windows.Forms

Namespace Controls
  Friend Structure ListViewItemData
    Public Sub New(ByVal value As String)
      Values = New String() {value}
    End Sub


    Public Sub New(ByVal value As String, ByVal tag As Object)
      Values = New String() {value}
      Me.Tag = tag
    End Sub


    Public Sub New(ByVal values() As String)
      Me.Values = GetValues(values)
    End Sub


    Public Sub New(ByVal values() As String, ByVal tag As Object)
      Me.Values = GetValues(values)
      Me.Tag = tag
    End Sub


    Public Sub New(ByVal values() As String, ByVal tag As Object, ByVal checked As Boolean)
      Me.Values = GetValues(values)
      Me.Tag = tag
      Me.Checked = checked
    End Sub


    ''' <summary>
    ''' Replaces Nothing entries in place and returns the same array, so the caller's array changes
    ''' too; for example, {"a", Nothing} becomes {"a", ""}.
    ''' </summary>
    Private Function GetValues(ByVal values() As String) As String()
      Dim index As Integer

      For index = 0 To values.Length - 1
        If values(index) Is Nothing Then values(index) = ""
      Next index

      Return values
    End Function


    Public ReadOnly Tag As Object
    Public ReadOnly Values() As String
    Public ReadOnly Checked As Boolean
  End Structure
End Namespace
