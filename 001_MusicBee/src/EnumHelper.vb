' Maps enum values to display text and back by reflection over each value's field and its
' DescriptionAttribute. GetDescription and GetEnumInfo look up the field named by the value's
' ToString and prefer the attribute's Description over the member name. TryParseEnum works the
' other way, accepting an exact defined name first, then a case-insensitive name, then a
' case-insensitive description.
Imports System.ComponentModel
Imports System.Reflection

Friend NotInheritable Class EnumHelper

    Public Shared Function GetDescription(ByVal value As [Enum]) As String
        Dim result As String
        Dim field As FieldInfo = value.GetType().GetField(value.ToString())
        ' A value whose ToString is not a single member name has no field, such as a flags
        ' combination like "A, B" or an undefined number like "5", and yields an empty string.
        If field Is Nothing Then
            result = ""
        Else
            Dim attributes As Object() = field.GetCustomAttributes(GetType(DescriptionAttribute), False)
            If attributes.Length = 0 Then
                result = value.ToString()
            Else
                ' Only the first DescriptionAttribute counts, and inherit is False, so attributes
                ' come from this field alone.
                result = DirectCast(attributes(0), DescriptionAttribute).Description
            End If
        End If
        Return result
    End Function

    Public Shared Function GetEnumInfo(ByVal value As [Enum]) As EnumLabel
        Dim result As EnumLabel = Nothing
        Dim field As FieldInfo = value.GetType().GetField(value.ToString())
        Dim attributes As Object() = field.GetCustomAttributes(GetType(DescriptionAttribute), False)
        If attributes.Length = 0 Then
            result.DisplayText = value.ToString()
        Else
            result.DisplayText = DirectCast(attributes(0), DescriptionAttribute).Description
        End If
        ' Keeps every custom attribute of the field, not just the description, next to the
        ' original value.
        result.amcl = field.GetCustomAttributes(False)
        result.amck = value
        Return result
    End Function

    Public Shared Function TryParseEnum(ByVal enumType As Type, ByVal text As String, ByRef value As [Enum]) As Boolean
        ' IsDefined is case-sensitive, so "artist" for a member named Artist skips this fast path
        ' and is matched by the loop.
        If [Enum].IsDefined(enumType, text) Then
            value = DirectCast([Enum].Parse(enumType, text), [Enum])
            Return True
        End If
        For Each field As FieldInfo In enumType.GetFields()
            ' Skips the enum's special backing field, which GetFields also returns.
            If Not field.IsSpecialName Then
                If String.Compare(field.Name, text, StringComparison.OrdinalIgnoreCase) = 0 Then
                    value = DirectCast([Enum].Parse(enumType, text, True), [Enum])
                    Return True
                End If
                Dim attributes As Object() = field.GetCustomAttributes(GetType(DescriptionAttribute), False)
                If attributes.Length > 0 AndAlso String.Compare(DirectCast(attributes(0), DescriptionAttribute).Description, text, StringComparison.OrdinalIgnoreCase) = 0 Then
                    ' Parses the field name rather than the text, because a description need not
                    ' be a valid member name.
                    value = DirectCast([Enum].Parse(enumType, field.Name, True), [Enum])
                    Return True
                End If
            End If
        Next
        ' On failure the ByRef value is reset, so the caller gets Nothing rather than whatever it
        ' passed in.
        value = Nothing
        Return False
    End Function

End Class
