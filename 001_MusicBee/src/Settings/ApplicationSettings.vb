Imports System.Globalization

Namespace Settings

    ''' <summary>
    ''' Reads a settings file as XmlStreamWriter writes it (UserConfiguration.SaveSettings, saved
    ''' views): XmlParser flattens it into fields named by their element path below the root, such
    ''' as "HotKeys.KeyCommandPair.Key". A list is every field of one name, such as
    ''' "PlayerSavedQueue.int"; a group is one repeated element with the fields inside it
    ''' (GetFilteredGroup), and each Get reads either the whole file or one group. A missing value
    ''' reads as the type's default (False, 0, Nothing, an empty list). The members that read the
    ''' media types are in ApplicationSettings.2.vb.
    ''' </summary>
    Friend NotInheritable Partial Class ApplicationSettings

        Private ReadOnly fields As List(Of XmlField)
        Private ReadOnly firstIndex As Dictionary(Of String, Integer)
        Private ReadOnly comparison As StringComparison
        Private ReadOnly baseSettings As ApplicationSettings

        ''' <summary>
        ''' An empty url (a first start, with no settings file) reads the first-start values the
        ''' program ships (AppData\MusicBee3Settings.ini, embedded in the exe). A value missing from
        ''' the file is read from baseSettings when given. Names are compared ignoring case unless
        ''' caseSensitive.
        ''' </summary>
        Public Sub New(url As String, caseSensitive As Boolean, baseSettings As ApplicationSettings)
            If String.IsNullOrEmpty(url) Then
                Using stream As IO.Stream = GetType(ApplicationSettings).Assembly.GetManifestResourceStream("MusicBee3Settings.ini"), data As New IO.MemoryStream()
                    stream.CopyTo(data)
                    Me.fields = XmlParser.Load(data.ToArray())
                End Using
            Else
                Me.fields = XmlParser.Load(url)
            End If
            Me.comparison = If(caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            Me.baseSettings = baseSettings
            Me.firstIndex = New Dictionary(Of String, Integer)(If(caseSensitive, StringComparer.Ordinal, StringComparer.OrdinalIgnoreCase))
            For i As Integer = 0 To fields.Count - 1
                If Not firstIndex.ContainsKey(fields(i).Id) Then firstIndex.Add(fields(i).Id, i)
            Next
        End Sub

        ''' <summary>
        ''' The value of the first field named key, in the group or else in the whole file;
        ''' Nothing when there is none. A field of a container element has no value either.
        ''' </summary>
        Private Function GetValue(key As String, group As List(Of XmlField)) As String
            If group IsNot Nothing Then
                For Each field As XmlField In group
                    If String.Equals(field.Id, key, comparison) Then Return field.Value
                Next
                Return Nothing
            End If
            Dim index As Integer
            If firstIndex.TryGetValue(key, index) Then Return fields(index).Value
            If baseSettings IsNot Nothing Then Return baseSettings.GetValue(key, Nothing)
            Return Nothing
        End Function

        Private Function GetValues(key As String, group As List(Of XmlField)) As List(Of String)
            Dim values As New List(Of String)
            For Each field As XmlField In If(group, fields)
                If field.Value IsNot Nothing AndAlso String.Equals(field.Id, key, comparison) Then values.Add(field.Value)
            Next
            If values.Count = 0 AndAlso group Is Nothing AndAlso baseSettings IsNot Nothing Then Return baseSettings.GetValues(key, Nothing)
            Return values
        End Function

        Public Function ValueExists(key As String, Optional group As List(Of XmlField) = Nothing) As Boolean
            If group Is Nothing Then
                Return firstIndex.ContainsKey(key) OrElse (baseSettings IsNot Nothing AndAlso baseSettings.ValueExists(key))
            End If
            For Each field As XmlField In group
                If String.Equals(field.Id, key, comparison) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Each element named key (in the group, or in the whole file) with the fields inside it,
        ''' in file order.
        ''' </summary>
        Public Function GetFilteredGroup(key As String, Optional group As List(Of XmlField) = Nothing) As List(Of List(Of XmlField))
            Dim groups As New List(Of List(Of XmlField))
            Dim prefix As String = key & "."
            Dim current As List(Of XmlField) = Nothing
            For Each field As XmlField In If(group, fields)
                If String.Equals(field.Id, key, comparison) Then
                    current = New List(Of XmlField)
                    groups.Add(current)
                ElseIf current IsNot Nothing AndAlso field.Id.StartsWith(prefix, comparison) Then
                    current.Add(field)
                Else
                    current = Nothing
                End If
            Next
            If groups.Count = 0 AndAlso group Is Nothing AndAlso baseSettings IsNot Nothing Then Return baseSettings.GetFilteredGroup(key)
            Return groups
        End Function

        Public Function GetString(key As String, Optional group As List(Of XmlField) = Nothing) As String
            Return GetValue(key, group)
        End Function

        Public Function GetBoolean(key As String, Optional group As List(Of XmlField) = Nothing) As Boolean
            Dim result As Boolean
            Boolean.TryParse(GetValue(key, group), result)
            Return result
        End Function

        Public Function GetInteger(key As String, Optional group As List(Of XmlField) = Nothing) As Integer
            Dim result As Integer
            Integer.TryParse(GetValue(key, group), NumberStyles.Integer, CultureInfo.InvariantCulture, result)
            Return result
        End Function

        Public Function GetLong(key As String, Optional group As List(Of XmlField) = Nothing) As Long
            Dim result As Long
            Long.TryParse(GetValue(key, group), NumberStyles.Integer, CultureInfo.InvariantCulture, result)
            Return result
        End Function

        Public Function GetByte(key As String, Optional group As List(Of XmlField) = Nothing, Optional defaultValue As Byte = 0) As Byte
            Dim result As Byte
            If Byte.TryParse(GetValue(key, group), NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then Return result
            Return defaultValue
        End Function

        ''' <summary>
        ''' Floating-point values are written in the current culture.
        ''' </summary>
        Public Function GetDouble(key As String, Optional group As List(Of XmlField) = Nothing) As Double
            Dim result As Double
            Double.TryParse(GetValue(key, group), NumberStyles.Float, CultureInfo.CurrentCulture, result)
            Return result
        End Function

        Public Function GetSingle(key As String, Optional group As List(Of XmlField) = Nothing) As Single
            Dim result As Single
            Single.TryParse(GetValue(key, group), NumberStyles.Float, CultureInfo.CurrentCulture, result)
            Return result
        End Function

        ''' <summary>
        ''' The enum member named by the value, or the enum's zero value when there is none.
        ''' Nothing when the value is a number, which is how a value with no name of its own is
        ''' written, or a name the enum does not have.
        ''' </summary>
        Public Function GetEnum(key As String, enumType As Type, Optional group As List(Of XmlField) = Nothing) As [Enum]
            Dim value As String = GetValue(key, group)
            If String.IsNullOrEmpty(value) Then Return DirectCast([Enum].ToObject(enumType, 0), [Enum])
            If Not Char.IsLetter(value(0)) Then Return Nothing
            Try
                Return DirectCast([Enum].Parse(enumType, value, True), [Enum])
            Catch ex As ArgumentException
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' A font written as FontFamily, Size (points) and Style; Nothing when missing or when the
        ''' font cannot be made.
        ''' </summary>
        Public Function GetFont(key As String, Optional group As List(Of XmlField) = Nothing) As Font
            Dim family As String = GetValue(key & ".FontFamily", group)
            If String.IsNullOrEmpty(family) Then Return Nothing
            Dim size As Single = GetSingle(key & ".Size", group)
            Dim style As FontStyle = FontStyle.Regular
            Dim styleText As String = GetValue(key & ".Style", group)
            If Not String.IsNullOrEmpty(styleText) Then [Enum].TryParse(styleText, True, style)
            Try
                Return New Font(family, size, style, GraphicsUnit.Point)
            Catch
                Return Nothing
            End Try
        End Function

        Public Function GetStringList(key As String, Optional group As List(Of XmlField) = Nothing) As List(Of String)
            Return GetValues(key, group)
        End Function

        Public Function GetIntegerList(key As String, Optional group As List(Of XmlField) = Nothing) As List(Of Integer)
            Dim result As New List(Of Integer)
            For Each value As String In GetValues(key, group)
                Dim number As Integer
                If Integer.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, number) Then result.Add(number)
            Next
            Return result
        End Function

        Public Function GetByteList(key As String, Optional group As List(Of XmlField) = Nothing) As List(Of Byte)
            Dim result As New List(Of Byte)
            For Each value As String In GetValues(key, group)
                Dim number As Byte
                If Byte.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, number) Then result.Add(number)
            Next
            Return result
        End Function

        Public Function GetSingleList(key As String, Optional group As List(Of XmlField) = Nothing) As List(Of Single)
            Dim result As New List(Of Single)
            For Each value As String In GetValues(key, group)
                Dim number As Single
                If Single.TryParse(value, NumberStyles.Float, CultureInfo.CurrentCulture, number) Then result.Add(number)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Characters are written as their UTF-16 code numbers.
        ''' </summary>
        Public Function GetCharList(key As String, Optional group As List(Of XmlField) = Nothing) As List(Of Char)
            Dim result As New List(Of Char)
            For Each number As Integer In GetIntegerList(key, group)
                result.Add(ChrW(number))
            Next
            Return result
        End Function

    End Class

End Namespace
