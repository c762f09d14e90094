''' <summary>
''' Defines a plain pair of strings and a contact record that holds a name, address parts, a display
''' name and an active flag.
''' </summary>
Friend Structure StringPair
	Sub New(ByVal first As String, ByVal second As String)
		Me.First = first
		Me.Second = second
	End Sub

	Public First As String
	Public Second As String
End Structure

Friend NotInheritable Class ContactRecord
	' Methods
	Public Sub New(ByVal strName As String, ByVal strAddress As String, ByVal strCity As String, ByVal strRegion As String, ByVal strPostalCode As String, ByVal strCountry As String, ByVal strDisplayName As String)
		Me.Name = strName
		Me.Address = strAddress
		Me.City = strCity
		Me.Region = strRegion
		' A Nothing or empty display name falls back to the name, so Nothing with "Ann" gives
		' "Ann".
		Me.DisplayName = If(String.IsNullOrEmpty(strDisplayName), strName, strDisplayName)
		Me.PostalCode = strPostalCode
		Me.Country = strCountry
	End Sub

	Public Overrides Function ToString() As String
		Return Me.Name
	End Function

	' Fields
	Public Name As String
	Public Address As String
	Public City As String
	Public Region As String
	Public DisplayName As String
	Public PostalCode As String
	Public Country As String
	''' <summary>
	''' Every new record starts active because the constructor never sets this field.
	''' </summary>
	Public IsActive As Boolean = True
End Class
