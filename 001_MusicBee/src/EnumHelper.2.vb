' Reads DescriptionAttribute text from enum members and maps strings back to enum values by
' reflecting over the enum type's fields. Both GetDescription and GetEnumInfo use the member name
' when no description is present. TryParse accepts either a member name or a description.
Imports System.Reflection
Imports System.ComponentModel

Friend Class EnumHelper
    Public Shared Function GetDescription(ByVal value As [Enum]) As String
        ' A value that is not a single named member, such as an undefined number, has no field of
        ' that name, and an empty string is returned.
        Dim field = value.GetType().GetField(value.ToString())
        If (field Is Nothing) Then
            Return ""
        End If
        Dim attributes() = field.GetCustomAttributes(GetType(DescriptionAttribute), False)
        If (attributes.Length = 0) Then
            Return value.ToString()
        End If
        Return (DirectCast(attributes(0), DescriptionAttribute)).Description
    End Function

    Public Shared Function GetEnumInfo(ByVal value As [Enum]) As EnumInfo
        Dim e As New EnumInfo
        Dim field = value.GetType().GetField(value.ToString())
        Dim attributes() = field.GetCustomAttributes(GetType(DescriptionAttribute), False)
        If (attributes.Length = 0) Then
            e.Description = value.ToString()
        Else
            e.Description = (DirectCast(attributes(0), DescriptionAttribute)).Description
        End If
        ' Attributes holds every custom attribute on the member, not only the description.
        e.Attributes = field.GetCustomAttributes(False)
        e.Value = value
        Return e
    End Function

    Public Shared Function TryParse(ByVal enumType As Type, ByVal value As String, ByRef result As [Enum]) As Boolean
        ' Exact, case-sensitive member names parse directly, and other text goes to the
        ' case-insensitive search below.
        If [Enum].IsDefined(enumType, value) Then
            result = [Enum].Parse(enumType, value)
            Return True
        Else
            For Each field In enumType.GetFields
                ' Skips the special-named field every enum carries for its underlying value, so
                ' only members are compared.
                If Not field.IsSpecialName Then
                    If String.Compare(field.Name, value, StringComparison.OrdinalIgnoreCase) = 0 Then
                        result = [Enum].Parse(enumType, value, True)
                        Return True
                    End If
                    Dim attributes() = field.GetCustomAttributes(GetType(DescriptionAttribute), False)
                    If attributes.Length > 0 AndAlso String.Compare((DirectCast(attributes(0), DescriptionAttribute)).Description, value, StringComparison.OrdinalIgnoreCase) = 0 Then
                        ' A description match parses the member's own name, so a description that
                        ' differs from the name still yields the right value.
                        result = [Enum].Parse(enumType, field.Name, True)
                        Return True
                    End If
                End If
            Next
            Return False
        End If
    End Function
End Class
