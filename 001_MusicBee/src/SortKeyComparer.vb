''' <summary>
''' Orders StringIntPair items by _value ascending, breaking ties on _name with a case-insensitive
''' ordinal comparison.
''' </summary>
Friend NotInheritable Class SortKeyComparer
	Inherits Comparer(Of StringIntPair)
	Public Overrides Function Compare(ByVal x As StringIntPair, ByVal y As StringIntPair) As Integer
		Dim result As Integer
		If x._value = y._value Then
			result = String.Compare(x._name, y._name, StringComparison.OrdinalIgnoreCase)
		ElseIf x._value > y._value Then
			result = 1
		Else
			result = -1
		End If

		Return result
	End Function
End Class
