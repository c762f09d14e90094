Imports System.Globalization

Namespace Settings

    Partial Friend NotInheritable Class ApplicationSettings

        ''' <summary>
        ''' Tag codes are written as their byte values.
        ''' </summary>
        Public Function GetTagCode(key As String, Optional group As List(Of XmlField) = Nothing, Optional defaultValue As TagCode = TagCode.None) As TagCode
            Dim value As String = GetValue(key, group)
            Dim code As Byte
            If Byte.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, code) Then Return CType(code, TagCode)
            Return defaultValue
        End Function

        Public Function GetTagList(key As String, Optional group As List(Of XmlField) = Nothing) As List(Of TagCode)
            Dim result As New List(Of TagCode)
            For Each code As Integer In GetIntegerList(key, group)
                result.Add(CType(code, TagCode))
            Next
            Return result
        End Function

        Public Function GetSortList(key As String, Optional group As List(Of XmlField) = Nothing) As List(Of SortOrder)
            Dim result As New List(Of SortOrder)
            For Each order As Integer In GetIntegerList(key, group)
                result.Add(CType(order, SortOrder))
            Next
            Return result
        End Function

        ''' <summary>
        ''' Paths are written relative to the portable data folder where they lie under it.
        ''' </summary>
        Public Function GetFolderLocation(key As String, Optional group As List(Of XmlField) = Nothing) As FolderLocation
            Dim value As String = GetValue(key, group)
            If String.IsNullOrEmpty(value) Then Return Nothing
            Return New FolderLocation(EnvironmentSettings.PortableUrlResolver.GetAbsolutePath(value))
        End Function

        Public Function GetFolderLocationList(key As String, Optional group As List(Of XmlField) = Nothing) As List(Of FolderLocation)
            Dim result As New List(Of FolderLocation)
            For Each value As String In GetValues(key, group)
                If value.Length > 0 Then result.Add(New FolderLocation(EnvironmentSettings.PortableUrlResolver.GetAbsolutePath(value)))
            Next
            Return result
        End Function

        Public Function GetUrl(key As String, Optional group As List(Of XmlField) = Nothing) As Url
            Dim value As String = GetValue(key, group)
            If String.IsNullOrEmpty(value) Then Return Url.Empty
            Return New Url(EnvironmentSettings.PortableUrlResolver.GetAbsolutePath(value))
        End Function

        ''' <summary>
        ''' The file urls of a list, in the list type XmlStreamWriter.WriteUrlList writes (taken as
        ''' urls, so no separator is added after a file's name).
        ''' </summary>
        Public Function GetUrlList(key As String, Optional group As List(Of XmlField) = Nothing) As List(Of FolderLocation)
            Return GetValues(key, group).Where(Function(value) value.Length > 0).Select(Function(value) New FolderLocation(New Url(EnvironmentSettings.PortableUrlResolver.GetAbsolutePath(value)))).ToList()
        End Function

        ''' <summary>
        ''' The columns of a list: each key element holds a Code and a Width. With hideRank the
        ''' Rank column is left out.
        ''' </summary>
        Public Function GetFields(key As String, hideRank As Boolean) As List(Of Field)
            Dim result As New List(Of Field)
            For Each fieldGroup As List(Of XmlField) In GetFilteredGroup(key)
                Dim code As TagCode = GetTagCode(key & ".Code", fieldGroup)
                If hideRank AndAlso code = TagCode.Rank Then Continue For
                Dim field As Field = Media.Fields.GetValue(code)
                If field.Code = TagCode.None Then Continue For
                field.Width = GetInteger(key & ".Width", fieldGroup)
                result.Add(field)
            Next
            Return result
        End Function

        ''' <summary>
        ''' As GetFields, keeping only the first column of each tag.
        ''' </summary>
        Public Function GetUniqueFields(key As String) As Field()
            Dim result As New List(Of Field)
            For Each field As Field In GetFields(key, False)
                If Not result.Contains(field) Then result.Add(field)
            Next
            Return result.ToArray()
        End Function

        Public Function GetColumnSortOrder(key As String, Optional group As List(Of XmlField) = Nothing) As List(Of ColumnSortOrder)
            Dim result As New List(Of ColumnSortOrder)
            For Each sortGroup As List(Of XmlField) In GetFilteredGroup(key, group)
                Dim order As SortOrder = SortOrder.Ascending
                Dim orderText As String = GetValue(key & ".SortOrder", sortGroup)
                If Not String.IsNullOrEmpty(orderText) Then [Enum].TryParse(orderText, True, order)
                result.Add(New ColumnSortOrder(GetInteger(key & ".ColumnIndex", sortGroup), order))
            Next
            Return result
        End Function

        ''' <summary>
        ''' Each key element holds a Field, a Text and, for a conditional rule, its Func template.
        ''' </summary>
        Public Function GetNamingRules(key As String, Optional group As List(Of XmlField) = Nothing) As NamingRule()
            Dim result As New List(Of NamingRule)
            For Each ruleGroup As List(Of XmlField) In GetFilteredGroup(key, group)
                Dim rule As New NamingRule(GetTagCode(key & ".Field", ruleGroup), If(GetValue(key & ".Text", ruleGroup), ""))
                Dim func As String = GetValue(key & ".Func", ruleGroup)
                If Not String.IsNullOrEmpty(func) Then rule.ConditionalRules = NamingConvention.GetConditionalRules(func)
                result.Add(rule)
            Next
            Return result.ToArray()
        End Function

        ''' <summary>
        ''' The query in the key element: its CombineMethod and Criteria, each criteria with a
        ''' Field, a Comparison, Value1 (and Value2 for a range, or Value1 to ValueN for a list) and
        ''' an optional nested query "And" plus its index. Without a stored query the result is
        ''' Nothing when nothingWhenMissing, else an empty query.
        ''' </summary>
        Public Function GetQuery(key As String, group As List(Of XmlField), nothingWhenMissing As Boolean) As Query
            Dim queryGroups As List(Of List(Of XmlField)) = GetFilteredGroup(key, group)
            If queryGroups.Count = 0 Then Return If(nothingWhenMissing, Nothing, New Query())
            Return ReadQuery(key, queryGroups(0))
        End Function

        Private Function ReadQuery(key As String, queryGroup As List(Of XmlField)) As Query
            Dim conditions As New List(Of QueryCondition)
            Dim criteriaKey As String = key & ".Criteria"
            Dim index As Integer = 0
            For Each criteria As List(Of XmlField) In GetFilteredGroup(criteriaKey, queryGroup)
                Dim field As TagCode = GetTagCode(criteriaKey & ".Field", criteria)
                Dim comparisonType As QueryComparisonType = CType(GetInteger(criteriaKey & ".Comparison", criteria), QueryComparisonType)
                Dim condition As QueryCondition
                If comparisonType = QueryComparisonType.IsAnyOf OrElse comparisonType = QueryComparisonType.IsNoneOf Then
                    Dim values As New List(Of String)
                    Dim n As Integer = 1
                    While ValueExists(criteriaKey & ".Value" & CStr(n), criteria)
                        values.Add(GetValue(criteriaKey & ".Value" & CStr(n), criteria))
                        n += 1
                    End While
                    condition = New QueryCondition(field, comparisonType, values)
                ElseIf ValueExists(criteriaKey & ".Value2", criteria) Then
                    condition = New QueryCondition(field, comparisonType, If(GetValue(criteriaKey & ".Value1", criteria), ""), GetValue(criteriaKey & ".Value2", criteria))
                Else
                    condition = New QueryCondition(field, comparisonType, If(GetValue(criteriaKey & ".Value1", criteria), ""))
                End If
                Dim nestKey As String = criteriaKey & ".And" & CStr(index)
                If ValueExists(nestKey, criteria) Then condition.SetNestConditions(QueryNestType.And, ReadQuery(nestKey, criteria))
                conditions.Add(condition)
                index += 1
            Next
            Dim query As New Query(conditions)
            query.CombineMethod = CType(GetInteger(key & ".CombineMethod", queryGroup), QueryCombineMethod)
            Return query
        End Function

    End Class

End Namespace
