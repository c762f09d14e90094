' Represents one function call or condition inside a naming template: it evaluates that call
' against a MediaFile to produce text, and it turns the call back into template syntax.
' SetComparison must run before any comparison is evaluated. It sorts each operand into a literal
' number, date or text, parsed once and cached, or a field or expression that is read again for
' every file. GetTagValue branches on FunctionCode, and conditional branches call ExecuteCompare;
' $And, $Or, $Contains and $IsMatch return "T" or "F", which a LogicalFunction comparison then
' tests. Every evaluation path shares the single textValue buffer, so each step clears it before
' it writes.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Media
Friend Class NamingConditionalRule

  Public Sub New()
    Me.textValue = New StringBuilder(128)
  End Sub

  ''' <summary>
  ''' Selects the branch taken by GetTagValue, GetMissingTags and ToString.
  ''' </summary>
  Public FunctionCode As NamingFunctionCode
  ''' <summary>
  ''' For non-conditional functions, the source rules live in CompareToRules and are reached through
  ''' the Parameter0 alias.
  ''' </summary>
  Public CompareFromRules, CompareToRules, ConditionTrueRules, ConditionFalseRules, Parameter1Rules, Parameter2Rules As NamingRule()
  Public ComparisonType As QueryComparisonType
  ''' <summary>
  ''' Parameter1 holds whatever the function needs: an Integer count or index, a Regex, a split
  ''' separator, a date format string, a second NamingConditionalRule for $And/$Or, or a
  ''' PluginCustomFunctionInfo. Parameter2 holds the 1-based split index.
  ''' </summary>
  Public Parameter1, Parameter2 As Object
  ''' <summary>
  ''' One rule array per plugin argument, each formatted in order into the plugin's ParameterValues.
  ''' </summary>
  Public PluginFunctionParameters As NamingRule()()
  Public PluginFunctionName As String

  ''' <summary>
  ''' Comparison types are set by SetComparison. Literal operands carry the LiteralString flag, and
  ''' compareDataType keeps only the bits under &amp;HF, so ExecuteCompare can tell cached literals
  ''' from values it must read again.
  ''' </summary>
  Private compareDataType As DataType = DataType.String
  Private compareFromDataType As DataType = DataType.String
  Private compareToDataType As DataType = DataType.String
  ''' <summary>
  ''' Literal operand values stay as cached by SetComparison. Values for field operands are
  ''' overwritten on each ExecuteCompare call.
  ''' </summary>
  Private compareTextValue1, compareTextValue2 As String
  Private compareNumberValue1, compareNumberValue2 As Double
  Private compareDateValue1, compareDateValue2 As DateTime
  ''' <summary>
  ''' A reused scratch buffer; every use sets Length to 0 first, because the previous step's text is
  ''' still in it.
  ''' </summary>
  Private ReadOnly textValue As StringBuilder

  ''' <summary>
  ''' An alias of CompareToRules, so function calls and two-operand comparisons share one storage
  ''' slot.
  ''' </summary>
  Public Property Parameter0() As NamingRule()
    Get
      Return Me.CompareToRules
    End Get
    Set(ByVal value As NamingRule())
      Me.CompareToRules = value
    End Set
  End Property

  ''' <summary>
  ''' Produces a deep copy: rule arrays, a nested $And/$Or rule and plugin info are cloned. Regex,
  ''' numbers and strings in Parameter1/Parameter2 are shared by reference. The cached comparison
  ''' types and literal values are copied, so the clone is ready to evaluate without calling
  ''' SetComparison again.
  ''' </summary>
  Public Function Clone() As NamingConditionalRule
    Dim newRule As New NamingConditionalRule
    newRule.FunctionCode = Me.FunctionCode
    newRule.CompareFromRules = CloneRules(Me.CompareFromRules)
    newRule.ComparisonType = Me.ComparisonType
    newRule.CompareToRules = CloneRules(Me.CompareToRules)
    newRule.ConditionTrueRules = CloneRules(Me.ConditionTrueRules)
    newRule.ConditionFalseRules = CloneRules(Me.ConditionFalseRules)
    If Not (TypeOf Me.Parameter1 Is NamingConditionalRule) Then
      newRule.Parameter1 = Me.Parameter1
    Else
      newRule.Parameter1 = CType(Me.Parameter1, NamingConditionalRule).Clone()
    End If
    newRule.Parameter2 = Me.Parameter2
    newRule.Parameter1Rules = CloneRules(Me.Parameter1Rules)
    newRule.Parameter2Rules = CloneRules(Me.Parameter2Rules)
    newRule.PluginFunctionName = Me.PluginFunctionName
    If Me.PluginFunctionParameters IsNot Nothing Then
      ' Plugin info is cloned separately for each rule, because GetTagValue writes argument values
      ' into its ParameterValues; sharing one instance would let two rules overwrite each other's
      ' arguments.
      If Me.Parameter1 IsNot Nothing Then newRule.Parameter1 = CType(Me.Parameter1, PluginCustomFunctionInfo).Clone
      newRule.PluginFunctionParameters = New NamingRule(Me.PluginFunctionParameters.Length - 1)() {}
      For i As Integer = 0 To Me.PluginFunctionParameters.Length - 1
        newRule.PluginFunctionParameters(i) = Me.CloneRules(Me.PluginFunctionParameters(i))
      Next
    End If
    newRule.compareDataType = Me.compareDataType
    newRule.compareFromDataType = Me.compareFromDataType
    newRule.compareToDataType = Me.compareToDataType
    newRule.compareTextValue1 = Me.compareTextValue1
    newRule.compareTextValue2 = Me.compareTextValue2
    newRule.compareNumberValue1 = Me.compareNumberValue1
    newRule.compareNumberValue2 = Me.compareNumberValue2
    newRule.compareDateValue1 = Me.compareDateValue1
    newRule.compareDateValue2 = Me.compareDateValue2
    Return newRule
  End Function

  ''' <summary>
  ''' Nothing stays Nothing; otherwise each rule is cloned into a new array of the same length.
  ''' </summary>
  Private Function CloneRules(ByVal rules As NamingRule()) As NamingRule()
    If rules Is Nothing Then Return Nothing
    Dim newRules(rules.Length - 1) As NamingRule
    For i As Integer = 0 To rules.Length - 1
      newRules(i) = rules(i).Clone
    Next
    Return newRules
  End Function

  '************************************************************************************************************
  '
  '  CONDITION
  '
  '************************************************************************************************************
  Public Sub SetComparison(ByVal compareFromRules As NamingRule(), ByVal comparisonType As QueryComparisonType)
    ' The single-operand form, used for tests such as IsNull. Setting compareDataType to None
    ' keeps ExecuteCompare out of the number and date branches, so it falls through to the text
    ' branch. CompareToRules is left unchanged.
    Me.CompareFromRules = compareFromRules
    NamingConditionalRule.SetComparisonDataType(compareFromRules, Me.compareFromDataType, Me.compareNumberValue1, Me.compareDateValue1, Me.compareTextValue1)
    Me.compareDataType = DataType.None
    Me.ComparisonType = comparisonType
  End Sub
  Public Sub SetComparison(ByVal compareFromRules As NamingRule(), ByVal comparisonType As QueryComparisonType, ByVal compareToRules As NamingRule())
    Me.CompareFromRules = compareFromRules
    NamingConditionalRule.SetComparisonDataType(compareFromRules, Me.compareFromDataType, Me.compareNumberValue1, Me.compareDateValue1, Me.compareTextValue1)
    Me.ComparisonType = comparisonType
    Me.CompareToRules = compareToRules
    NamingConditionalRule.SetComparisonDataType(compareToRules, Me.compareToDataType, Me.compareNumberValue2, Me.compareDateValue2, Me.compareTextValue2)
    ' When the two operands have different base types, the comparison is done as text. Example:
    ' literal "5" (Number|LiteralString) against a numeric field gives Number; literal "abc"
    ' against that same field gives String.
    If (CInt(Me.compareFromDataType) And &HF) <> (CInt(Me.compareToDataType) And &HF) Then
      Me.compareDataType = DataType.String
    Else
      Me.compareDataType = Me.compareFromDataType And CType(&HF, DataType)
    End If
  End Sub
  ''' <summary>
  ''' An operand is a cacheable literal only when it is exactly one rule with no field and no nested
  ''' conditional. Anything else (several rules, a field mixed with text, a function) is a
  ''' non-literal String and is evaluated per file.
  ''' </summary>
  Private Shared Sub SetComparisonDataType(ByVal rules As NamingRule(), ByRef compareDataType As DataType, ByRef compareNumber As Double, ByRef compareDate As DateTime, ByRef compareText As String)
    If rules.Length <> 1 OrElse (rules(0).Text.Length > 0 AndAlso rules(0).Field <> TagCode.None) OrElse rules(0).ConditionalRules IsNot Nothing Then
      compareDataType = DataType.String : Exit Sub
    End If
    If rules(0).Field = TagCode.None Then
      ' Number is tried before Date, so "2010" is cached as the number 2010, not as a date. Both
      ' parses use the current culture.
      If Double.TryParse(rules(0).Text, compareNumber) Then
        compareDataType = DataType.Number Or DataType.LiteralString
      ElseIf DateTime.TryParse(rules(0).Text, compareDate) Then
        compareDataType = DataType.Date Or DataType.LiteralString
      Else
        compareDataType = DataType.String Or DataType.LiteralString
        ' Only text literals store compareText; number and date literals fill only their own value
        ' field.
        compareText = rules(0).Text
      End If
    Else
      ' A bare field takes its data type from the field definition, without the LiteralString
      ' flag, so its value is read from each file.
      compareDataType = Fields.GetDataType(rules(0).Field)
    End If
  End Sub

  '************************************************************************************************************
  '
  '  EVALUATION
  '
  '************************************************************************************************************
  Public Function GetTagValue(ByVal file As MediaFile, ByVal sourceFileIndex As Integer, ByVal formatType As NamingFieldFormat, ByVal applyFileNamingRules As Boolean) As String
    Me.textValue.Length = 0
    Select Case Me.FunctionCode
      Case NamingFunctionCode.Left
        Dim index As Integer = 0
        NamingConvention.GetFormatedValue(Me.Parameter0, file, sourceFileIndex, formatType, applyFileNamingRules, Me.textValue, index)
        Dim tagValue As String = Me.textValue.ToString
        ' Parameter1 is a character count; shorter values come back whole. "Hello" with 3 gives
        ' "Hel".
        If tagValue.Length <= CInt(Me.Parameter1) Then Return tagValue
        Return tagValue.Substring(0, CInt(Me.Parameter1))
      Case NamingFunctionCode.Mid
        Dim index As Integer = 0
        NamingConvention.GetFormatedValue(Me.Parameter0, file, sourceFileIndex, formatType, applyFileNamingRules, Me.textValue, index)
        Dim tagValue As String = Me.textValue.ToString
        ' Parameter1 is a zero-based start, and the rest of the string is returned. "Hello" with 2
        ' gives "llo"; a start at or past the end gives "".
        If CInt(Me.Parameter1) >= tagValue.Length Then Return ""
        Return tagValue.Substring(CInt(Me.Parameter1))
      Case NamingFunctionCode.Right
        Dim index As Integer = 0
        NamingConvention.GetFormatedValue(Me.Parameter0, file, sourceFileIndex, formatType, applyFileNamingRules, Me.textValue, index)
        Dim tagValue As String = Me.textValue.ToString
        ' "Hello" with 3 takes Substring(5-3) and gives "llo"; a count at or above the length
        ' returns the whole value.
        If tagValue.Length <= CInt(Me.Parameter1) Then Return tagValue
        Return tagValue.Substring(tagValue.Length - CInt(Me.Parameter1))
      Case NamingFunctionCode.Contains, NamingFunctionCode.IsMatch
        Dim firstTag As TagCode = TagCode.None
        ' A bare single field is read straight from the file and is not formatted; Artist,
        ' Composer and Genre use GetMultiValue, with the flag set only for $IsMatch.
        If Me.Parameter0.Length = 1 Then firstTag = Me.Parameter0(0).Field
        Dim tagValue As String
        Select Case firstTag
          Case TagCode.None
            Dim index As Integer = 0
            NamingConvention.GetFormatedValue(Me.Parameter0, file, sourceFileIndex, formatType, applyFileNamingRules, Me.textValue, index)
            tagValue = Me.textValue.ToString
          Case TagCode.Artist, TagCode.Composer, TagCode.Genre
            tagValue = file.GetMultiValue(firstTag, Me.FunctionCode = NamingFunctionCode.IsMatch)
          Case Else
            tagValue = file(firstTag)
        End Select
        If Me.FunctionCode = NamingFunctionCode.IsMatch Then
          ' Parameter1 holds a Regex built ahead of time; the result is the text "T" or "F" so
          ' that LogicalFunction comparisons can test it.
          Return If(CType(Me.Parameter1, Regex).IsMatch(tagValue), "T", "F")
        Else
          ' Cleared because textValue still holds the source value formatted above.
          Me.textValue.Length = 0
          Dim index As Integer = 0
          NamingConvention.GetFormatedValue(Me.Parameter1Rules, file, sourceFileIndex, formatType, applyFileNamingRules, Me.textValue, index)
          ' A case-insensitive ordinal substring test; an empty search text matches at index 0 and
          ' gives "T".
          Return If(tagValue.IndexOf(Me.textValue.ToString, StringComparison.OrdinalIgnoreCase) <> -1, "T", "F")
        End If
      Case NamingFunctionCode.RxReplace, NamingFunctionCode.Replace
        Dim index As Integer = 0

        'get source values
        NamingConvention.GetFormatedValue(Me.Parameter0, file, sourceFileIndex, formatType, applyFileNamingRules, Me.textValue, index)
        Dim tagValue As String = Me.textValue.ToString
        Me.textValue.Length = 0

        If Me.FunctionCode = NamingFunctionCode.RxReplace Then
          index = 0
          NamingConvention.GetFormatedValue(Me.Parameter2Rules, file, sourceFileIndex, formatType, applyFileNamingRules, Me.textValue, index)
          ' Regex.Replace is used, so group references such as $1 in the formatted replacement
          ' text are expanded.
          Return CType(Me.Parameter1, Regex).Replace(tagValue, Me.textValue.ToString)
        Else
          'get replace values
          index = 0
          NamingConvention.GetFormatedValue(Me.Parameter1Rules, file, sourceFileIndex, formatType, applyFileNamingRules, Me.textValue, index)
          ' An empty search string returns the source unchanged; String.Replace does not accept an
          ' empty oldValue.
          If Me.textValue.Length = 0 Then Return tagValue
          Dim separatorValue = Me.textValue.ToString
          Me.textValue.Length = 0
          index = 0
          NamingConvention.GetFormatedValue(Me.Parameter2Rules, file, sourceFileIndex, formatType, applyFileNamingRules, Me.textValue, index)
          Return tagValue.Replace(separatorValue, Me.textValue.ToString)
        End If
      Case NamingFunctionCode.RxSplit, NamingFunctionCode.RSplit, NamingFunctionCode.Split
        Dim index As Integer = 0
        NamingConvention.GetFormatedValue(Me.Parameter0, file, sourceFileIndex, formatType, applyFileNamingRules, Me.textValue, index)
        Dim subValues As String()
        If Me.FunctionCode = NamingFunctionCode.RxSplit Then
          subValues = CType(Me.Parameter1, Regex).Split(Me.textValue.ToString)
        Else
          subValues = Me.textValue.ToString.Split(New String() {CStr(Me.Parameter1)}, StringSplitOptions.None)
        End If
        ' Parameter2 is a 1-based position. For "a; b; c" split on ";" with position 2, Split
        ' gives "b"; RSplit counts from the end and also gives "b", while position 1 gives "a" for
        ' Split and "c" for RSplit. Each piece is trimmed, and out-of-range positions give "".
        Dim subIndex As Integer = CInt(Me.Parameter2) - 1
        If subIndex < 0 OrElse subIndex >= subValues.Length Then Return ""
        Return subValues(If(Me.FunctionCode = NamingFunctionCode.RSplit, subValues.Length - subIndex - 1, subIndex)).Trim
      Case NamingFunctionCode.Upper, NamingFunctionCode.Lower
        Dim index As Integer = 0
        NamingConvention.GetFormatedValue(Me.Parameter0, file, sourceFileIndex, formatType, applyFileNamingRules, Me.textValue, index)
        If Me.FunctionCode = NamingFunctionCode.Upper Then
          ' ToUpper and ToLower without arguments follow the current culture.
          Return Me.textValue.ToString.ToUpper
        Else
          Return Me.textValue.ToString.ToLower
        End If
      Case NamingFunctionCode.RomanNumerals
        Dim index As Integer = 0
        NamingConvention.GetFormatedValue(Me.Parameter0, file, sourceFileIndex, formatType, applyFileNamingRules, Me.textValue, index)
        Return StringHelper.GetRomanNumeral(Me.textValue.ToString)
      Case NamingFunctionCode.Trim
        Dim index As Integer = 0
        NamingConvention.GetFormatedValue(Me.Parameter0, file, sourceFileIndex, formatType, applyFileNamingRules, Me.textValue, index)
        Return Me.textValue.ToString.Trim
      Case NamingFunctionCode.Pad
        Dim index As Integer = 0
        NamingConvention.GetFormatedValue(Me.Parameter0, file, sourceFileIndex, formatType, applyFileNamingRules, Me.textValue, index)
        Dim numericValue As Integer
        ' Non-integer text, or a width over the 10 available zeros, is returned unchanged. "7"
        ' with width 3 uses format "000" and gives "007"; 1234 with width 2 keeps all its digits.
        If Not Integer.TryParse(Me.textValue.ToString, numericValue) OrElse CInt(Me.Parameter1) > 10 Then Return Me.textValue.ToString
        Return numericValue.ToString("0000000000".Substring(0, CInt(Me.Parameter1)))
      Case NamingFunctionCode.Length
        Dim index As Integer = 0
        NamingConvention.GetFormatedValue(Me.Parameter0, file, sourceFileIndex, formatType, applyFileNamingRules, Me.textValue, index)
        ' The index variable is reused only to hold the length.
        index = Me.textValue.ToString.Length
        Return index.ToString
      Case NamingFunctionCode.Group
        Dim index As Integer = 0
        NamingConvention.GetFormatedValue(Me.Parameter0, file, sourceFileIndex, formatType, applyFileNamingRules, Me.textValue, index)
        Dim groupString As String = Me.textValue.ToString
        ' Empty values and values that do not start with a letter fall into the "0-9" bucket.
        If groupString.Length = 0 OrElse Not Char.IsLetter(groupString(0)) Then Return "0-9"
        Dim groupSize As Integer = CInt(Me.Parameter1)
        If groupSize <= 0 Then groupSize = 2
        ' Accents are removed from the first letter before upper-casing, so an accented letter
        ' groups with its plain letter.
        Dim c As Char = Char.ToUpper(StringHelper.GetDiacriticInsensitiveChar(groupString(0)))
        Dim charCode As Integer = Convert.ToInt32(c)
        ' Aligns the letter down to a block of groupSize letters counted from 'A'. "Beatles" with
        ' size 3: 'B' is 66, (66-65)\3*3 = 0, so the block starts at 'A' and the loop adds 'B' and
        ' 'C', giving "ABC".
        charCode = Convert.ToInt32("A"c) + ((charCode - Convert.ToInt32("A"c)) \ groupSize) * groupSize
        groupString = ChrW(charCode)
        For i As Integer = 2 To groupSize
          charCode += 1
          c = ChrW(charCode)
          ' Stops at the first non-letter, so the last block can be short. "Zappa" with size 3
          ' starts at 'Y' (25\3*3 = 24), adds 'Z', then meets '[' and gives "YZ".
          If Not Char.IsLetter(c) Then Exit For
          groupString &= c
        Next
        Return groupString
      Case NamingFunctionCode.Sort, NamingFunctionCode.RemoveSortWords
        Dim index As Integer = 0
        NamingConvention.GetFormatedValue(Me.Parameter0, file, sourceFileIndex, formatType, applyFileNamingRules, Me.textValue, index)
        Dim tagValue As String = Me.textValue.ToString
        If Me.FunctionCode = NamingFunctionCode.Sort Then
          Return MediaFileComparer.GetSortName(tagValue)
        Else
          Dim sortName As String = MediaFileComparer.GetSortName(tagValue)
          ' When the sort name equals the original, the value is returned unchanged. Otherwise the
          ' sort name is cut before its last ", ": a sort name of "Beatles, The" gives "Beatles".
          If String.CompareOrdinal(tagValue, sortName) = 0 Then Return tagValue Else index = sortName.LastIndexOf(", ", StringComparison.Ordinal)
          If index = -1 Then Return tagValue
          Return sortName.Substring(0, index)
        End If
      Case NamingFunctionCode.First
        ' Only a bare single field takes the Artist or Composer shortcut; everything else is
        ' formatted and split by StringHelper.GetSplitValues. No sub-values gives "".
        Dim firstTag As TagCode = If(Me.Parameter0.Length = 1, Me.Parameter0(0).Field, TagCode.None)
        Dim subvalues As String()
        Select Case firstTag
          Case TagCode.Artist
            Return file.GetFirstArtist
          Case TagCode.Composer
            subvalues = file.GetTagValuesWithRoleStripped(firstTag)
          Case Else
            Dim index As Integer = 0
            NamingConvention.GetFormatedValue(Me.Parameter0, file, sourceFileIndex, formatType, applyFileNamingRules, Me.textValue, index)
            subvalues = StringHelper.GetSplitValues(Me.textValue.ToString)
        End Select
        Return If(subvalues.Length = 0, "", subvalues(0))
      Case NamingFunctionCode.Date
        Dim index As Integer = 0
        NamingConvention.GetFormatedValue(Me.Parameter0, file, sourceFileIndex, formatType, applyFileNamingRules, Me.textValue, index)
        ' Values of four characters or fewer count as a year alone: an integer such as "1999" is
        ' passed through, and anything else, including "", gives "".
        If Me.textValue.Length <= 4 Then
          Dim year As Integer
          If Not Integer.TryParse(Me.textValue.ToString, year) Then Return ""
          Return Me.textValue.ToString
        End If
        Dim dateValue As DateTime
        If Not DateTime.TryParse(Me.textValue.ToString, dateValue) Then Return ""
        ' Longer values are parsed in the current culture and re-formatted with the format string
        ' in Parameter1; text that does not parse gives "".
        Return dateValue.ToString(CStr(Me.Parameter1))
      Case NamingFunctionCode.Plugin
        ' The plugin is found by name on first use, under a lock on the shared registry. A missing
        ' name gives "" and leaves Parameter1 empty, so the lookup is tried again next time.
        If Me.Parameter1 Is Nothing Then
          Dim pluginInfo As PluginCustomFunctionInfo = Nothing
          SyncLock PluginManager.CustomFunctions
            If Not PluginManager.CustomFunctions.TryGetValue(Me.PluginFunctionName, pluginInfo) Then Return ""
          End SyncLock
          ' A private clone is kept, because argument values are written into it below.
          Me.Parameter1 = pluginInfo.Clone
        End If
        Dim plugin As PluginCustomFunctionInfo = CType(Me.Parameter1, PluginCustomFunctionInfo)
        Dim index As Integer
        ' Each argument is formatted on its own, and its text goes into the matching
        ' ParameterValues slot by index.
        For paramIndex As Integer = 0 To Me.PluginFunctionParameters.Length - 1
          Me.textValue.Length = 0
          index = 0
          NamingConvention.GetFormatedValue(Me.PluginFunctionParameters(paramIndex), file, sourceFileIndex, formatType, applyFileNamingRules, Me.textValue, index)
          plugin.ParameterValues(paramIndex) = Me.textValue.ToString
        Next
        Try
          Return plugin.Invoke
        Catch ex As Exception
          ' A failing plugin does not stop naming; the error becomes part of the output text.
          Return "$" & plugin.Name & " failed: " & ex.Message
        End Try
      Case NamingFunctionCode.And, NamingFunctionCode.Or
        ' Parameter1 is a second NamingConditionalRule; only its comparison is used, and its own
        ' FunctionCode is ignored. The second comparison runs only when it can change the result:
        ' when the first is true for $And, and when it is false for $Or.
        Dim condition As Boolean = Me.ExecuteCompare(file, sourceFileIndex)
        If Me.FunctionCode = NamingFunctionCode.And Then
          If condition Then condition = CType(Me.Parameter1, NamingConditionalRule).ExecuteCompare(file, sourceFileIndex)
          Return If(condition, "T", "F")
        Else
          If Not condition Then condition = CType(Me.Parameter1, NamingConditionalRule).ExecuteCompare(file, sourceFileIndex)
          Return If(condition, "T", "F")
        End If
      Case Else
        Dim condition As Boolean = Me.ExecuteCompare(file, sourceFileIndex)
        ' $If, $IsNull and other conditional codes: the condition picks one rule list, and
        ' textValue is cleared because ExecuteCompare leaves its operand text in it.
        Dim rules As NamingRule() = If(condition, Me.ConditionTrueRules, Me.ConditionFalseRules)
        Me.textValue.Length = 0
        Dim index As Integer = 0
        NamingConvention.GetFormatedValue(rules, file, sourceFileIndex, formatType, applyFileNamingRules, Me.textValue, index)
        Return Me.textValue.ToString
    End Select
  End Function
  ''' <summary>
  ''' For $If and $IsNull, the condition is evaluated with sourceFileIndex -1, and only the branch
  ''' that would be taken is passed on to NamingConvention.GetMissingTags. The listed logical and
  ''' matching functions return False without inspecting anything. All other functions pass
  ''' Parameter0.
  ''' </summary>
  Public Function GetMissingTags(ByVal file As MediaFile, ByVal missingTags As List(Of TagCode)) As Boolean
    Select Case Me.FunctionCode
      Case NamingFunctionCode.If, NamingFunctionCode.IsNull
        Dim rules As NamingRule() = If(Me.ExecuteCompare(file, -1), Me.ConditionTrueRules, Me.ConditionFalseRules)
        Return NamingConvention.GetMissingTags(file, rules, missingTags)
      Case NamingFunctionCode.And, NamingFunctionCode.Or, NamingFunctionCode.Replace, NamingFunctionCode.Contains, NamingFunctionCode.IsMatch, NamingFunctionCode.RxReplace
        Return False
      Case Else
        Return NamingConvention.GetMissingTags(file, Me.Parameter0, missingTags)
    End Select
  End Function
  ''' <summary>
  ''' Evaluates the comparison for one file. Non-literal operands are formatted raw, without
  ''' file-naming rules, and parsed again on each call, while literal operands keep the values
  ''' SetComparison cached.
  ''' </summary>
  Private Function ExecuteCompare(ByVal file As MediaFile, ByVal sourceFileIndex As Integer) As Boolean
    If Me.ComparisonType = QueryComparisonType.LogicalFunction Then
      Me.textValue.Length = 0
      Dim index As Integer = 0
      NamingConvention.GetFormatedValue(Me.CompareFromRules, file, sourceFileIndex, NamingFieldFormat.Raw, False, Me.textValue, index)
      ' A LogicalFunction comparison is true only when the formatted result begins with "T", which
      ' matches what $And, $Or, $Contains and $IsMatch return.
      Return Me.textValue.Length > 0 AndAlso Me.textValue.Chars(0) = "T"c
    End If
    Dim rootPathLength As Integer
    If Me.compareDataType = DataType.Number Then
      If Me.compareFromDataType <> (DataType.Number Or DataType.LiteralString) Then
        Me.textValue.Length = 0
        rootPathLength = 0
        NamingConvention.GetFormatedValue(Me.CompareFromRules, file, sourceFileIndex, NamingFieldFormat.Raw, False, Me.textValue, rootPathLength)
        ' A failed parse sets the value to 0, so a blank or non-numeric tag compares as 0.
        Double.TryParse(Me.textValue.ToString, Me.compareNumberValue1)
      End If
      If Me.compareToDataType <> (DataType.Number Or DataType.LiteralString) Then
        Me.textValue.Length = 0
        rootPathLength = 0
        NamingConvention.GetFormatedValue(Me.CompareToRules, file, sourceFileIndex, NamingFieldFormat.Raw, False, Me.textValue, rootPathLength)
        Double.TryParse(Me.textValue.ToString, Me.compareNumberValue2)
      End If
      Select Case Me.ComparisonType
        Case QueryComparisonType.LessThan
          Return Me.compareNumberValue1 < Me.compareNumberValue2
        Case QueryComparisonType.LessThanEqual
          Return Me.compareNumberValue1 <= Me.compareNumberValue2
        Case QueryComparisonType.Is
          Return Me.compareNumberValue1 = Me.compareNumberValue2
        Case QueryComparisonType.IsNot
          Return Me.compareNumberValue1 <> Me.compareNumberValue2
        Case QueryComparisonType.GreaterThanEqual
          Return Me.compareNumberValue1 >= Me.compareNumberValue2
        Case QueryComparisonType.GreaterThan
          Return Me.compareNumberValue1 > Me.compareNumberValue2
      End Select
    ElseIf Me.compareDataType = DataType.Date Then
      If Me.compareFromDataType <> (DataType.Date Or DataType.LiteralString) Then
        Me.textValue.Length = 0
        rootPathLength = 0
        NamingConvention.GetFormatedValue(Me.CompareFromRules, file, sourceFileIndex, NamingFieldFormat.Raw, False, Me.textValue, rootPathLength)
        ' A failed parse sets the value to DateTime.MinValue, so a blank date compares earlier
        ' than any real date.
        DateTime.TryParse(Me.textValue.ToString, Me.compareDateValue1)
      End If
      If Me.compareToDataType <> (DataType.Date Or DataType.LiteralString) Then
        Me.textValue.Length = 0
        rootPathLength = 0
        NamingConvention.GetFormatedValue(Me.CompareToRules, file, sourceFileIndex, NamingFieldFormat.Raw, False, Me.textValue, rootPathLength)
        DateTime.TryParse(Me.textValue.ToString, Me.compareDateValue2)
      End If
      Select Case Me.ComparisonType
        Case QueryComparisonType.LessThan
          Return DateTime.Compare(Me.compareDateValue1, Me.compareDateValue2) < 0
        Case QueryComparisonType.LessThanEqual
          Return DateTime.Compare(Me.compareDateValue1, Me.compareDateValue2) <= 0
        Case QueryComparisonType.Is
          Return DateTime.Compare(Me.compareDateValue1, Me.compareDateValue2) = 0
        Case QueryComparisonType.IsNot
          Return DateTime.Compare(Me.compareDateValue1, Me.compareDateValue2) <> 0
        Case QueryComparisonType.GreaterThanEqual
          Return DateTime.Compare(Me.compareDateValue1, Me.compareDateValue2) >= 0
        Case QueryComparisonType.GreaterThan
          Return DateTime.Compare(Me.compareDateValue1, Me.compareDateValue2) > 0
      End Select
    Else
      If Me.compareFromDataType <> (DataType.String Or DataType.LiteralString) Then
        ' A bare single field is read straight from the file indexer, skipping formatting. An
        ' IsNull test on AlbumArtist reads AlbumArtistTagged instead.
        If Me.CompareFromRules.Length = 1 AndAlso Me.CompareFromRules(0).Field <> TagCode.None AndAlso Me.CompareFromRules(0).Text.Length = 0 Then
          Me.compareTextValue1 = file(If(Me.ComparisonType = QueryComparisonType.IsNull AndAlso Me.CompareFromRules(0).Field = TagCode.AlbumArtist, TagCode.AlbumArtistTagged, Me.CompareFromRules(0).Field))
        Else
          Me.textValue.Length = 0
          rootPathLength = 0
          NamingConvention.GetFormatedValue(Me.CompareFromRules, file, sourceFileIndex, NamingFieldFormat.Raw, False, Me.textValue, rootPathLength)
          Me.compareTextValue1 = Me.textValue.ToString
        End If
      End If
      ' CompareToRules is Nothing in the single-operand form, and compareTextValue2 is then left
      ' as it was.
      If Me.CompareToRules IsNot Nothing AndAlso Me.compareToDataType <> (DataType.String Or DataType.LiteralString) Then
        Me.textValue.Length = 0
        rootPathLength = 0
        NamingConvention.GetFormatedValue(Me.CompareToRules, file, sourceFileIndex, NamingFieldFormat.Raw, False, Me.textValue, rootPathLength)
        Me.compareTextValue2 = Me.textValue.ToString
      End If
      Select Case Me.ComparisonType
        Case QueryComparisonType.IsNull
          Return String.IsNullOrEmpty(Me.compareTextValue1)
        Case QueryComparisonType.LessThan
          ' Text comparisons are ordinal and ignore case, so "abc" Is "ABC" is true.
          Return String.Compare(Me.compareTextValue1, Me.compareTextValue2, StringComparison.OrdinalIgnoreCase) < 0
        Case QueryComparisonType.LessThanEqual
          Return String.Compare(Me.compareTextValue1, Me.compareTextValue2, StringComparison.OrdinalIgnoreCase) <= 0
        Case QueryComparisonType.Is
          Return String.Compare(Me.compareTextValue1, Me.compareTextValue2, StringComparison.OrdinalIgnoreCase) = 0
        Case QueryComparisonType.IsNot
          Return String.Compare(Me.compareTextValue1, Me.compareTextValue2, StringComparison.OrdinalIgnoreCase) <> 0
        Case QueryComparisonType.GreaterThanEqual
          Return String.Compare(Me.compareTextValue1, Me.compareTextValue2, StringComparison.OrdinalIgnoreCase) >= 0
        Case QueryComparisonType.GreaterThan
          Return String.Compare(Me.compareTextValue1, Me.compareTextValue2, StringComparison.OrdinalIgnoreCase) > 0
      End Select
    End If
    ' Any comparison type that the chosen branch does not list ends here as False.
    Return False
  End Function

  '************************************************************************************************************
  '
  '  DESCRIPTIVE
  '
  '************************************************************************************************************
  Private Sub ComparisonToString(ByVal text As StringBuilder, ByVal descriptiveTags As Boolean)
    ' Literal text operands are written in double quotes, with inner quotes escaped with a
    ' backslash. Other operands are rendered as template expressions. No operator is written for
    ' comparison types other than the six listed.
    If Me.compareFromDataType = (DataType.String Or DataType.LiteralString) Then
      text.Append(""""c)
      text.Append(NamingConvention.ToString(Me.CompareFromRules, descriptiveTags, False, False).Replace("""", "\"""))
      text.Append(""""c)
    Else
      text.Append(NamingConvention.ToString(Me.CompareFromRules, descriptiveTags, True, False))
    End If
    Select Case Me.ComparisonType
      Case QueryComparisonType.Is
        text.Append("="c)
      Case QueryComparisonType.IsNot
        text.Append("!=")
      Case QueryComparisonType.LessThan
        text.Append("<"c)
      Case QueryComparisonType.LessThanEqual
        text.Append("<=")
      Case QueryComparisonType.GreaterThan
        text.Append(">"c)
      Case QueryComparisonType.GreaterThanEqual
        text.Append(">=")
    End Select
    If Me.compareToDataType = (DataType.String Or DataType.LiteralString) Then
      text.Append(""""c)
      text.Append(NamingConvention.ToString(Me.CompareToRules, descriptiveTags, False, False).Replace("""", "\"""))
      text.Append(""""c)
    Else
      text.Append(NamingConvention.ToString(Me.CompareToRules, descriptiveTags, True, False))
    End If
  End Sub
  ''' <summary>
  ''' Existing \" sequences are unescaped first and then every quote is escaped, so escaped quotes
  ''' are not escaped twice: a"b and a\"b both become a\"b.
  ''' </summary>
  Private Function GetEscapedQuotedString(ByVal value As String) As String
    If value.IndexOf(""""c) = -1 Then Return value
    Return value.Replace("\""", """").Replace("""", "\""")
  End Function
  Public Overrides Function ToString() As String
    Return Me.ToString(True)
  End Function
  ''' <summary>
  ''' Built in two passes: the first writes the function name and opening parenthesis (and all of
  ''' $And/$Or), and the second appends the arguments that function takes.
  ''' </summary>
  Public Overloads Function ToString(ByVal descriptiveTags As Boolean) As String
    Dim text As New StringBuilder(128)
    Select Case Me.FunctionCode
      Case NamingFunctionCode.If
        text.Append("$If(")
        If Me.ComparisonType = QueryComparisonType.LogicalFunction Then
          text.Append(NamingConvention.ToString(Me.CompareFromRules, descriptiveTags, True, False))
        Else
          Me.ComparisonToString(text, descriptiveTags)
        End If
        text.Append(","c)
      Case NamingFunctionCode.IsNull
        text.Append("$IsNull(")
        text.Append(NamingConvention.ToString(Me.CompareFromRules, descriptiveTags, True, False))
        text.Append(","c)
      Case NamingFunctionCode.And, NamingFunctionCode.Or
        text.Append(If(Me.FunctionCode = NamingFunctionCode.And, "$And(", "$Or("))
        Me.ComparisonToString(text, descriptiveTags)
        text.Append(","c)
        CType(Me.Parameter1, NamingConditionalRule).ComparisonToString(text, descriptiveTags)
        text.Append(")"c)
      Case NamingFunctionCode.Left
        text.Append("$Left(")
      Case NamingFunctionCode.Mid
        text.Append("$Mid(")
      Case NamingFunctionCode.Right
        text.Append("$Right(")
      Case NamingFunctionCode.IsMatch
        text.Append("$IsMatch(")
      Case NamingFunctionCode.Contains
        text.Append("$Contains(")
      Case NamingFunctionCode.Replace
        text.Append("$Replace(")
      Case NamingFunctionCode.RxReplace
        text.Append("$RxReplace(")
      Case NamingFunctionCode.Split
        text.Append("$Split(")
      Case NamingFunctionCode.RxSplit
        text.Append("$RxSplit(")
      Case NamingFunctionCode.RSplit
        text.Append("$RSplit(")
      Case NamingFunctionCode.Upper
        text.Append("$Upper(")
      Case NamingFunctionCode.Lower
        text.Append("$Lower(")
      Case NamingFunctionCode.RomanNumerals
        text.Append("$RomanNumerals(")
      Case NamingFunctionCode.Trim
        text.Append("$Trim(")
      Case NamingFunctionCode.Pad
        text.Append("$Pad(")
      Case NamingFunctionCode.Length
        text.Append("$Len(")
      Case NamingFunctionCode.Group
        text.Append("$Group(")
      Case NamingFunctionCode.Sort
        text.Append("$Sort(")
      Case NamingFunctionCode.RemoveSortWords
        text.Append("$RemoveSortWords(")
      Case NamingFunctionCode.First
        text.Append("$First(")
      Case NamingFunctionCode.Date
        text.Append("$Date(")
      Case NamingFunctionCode.Plugin
        text.Append("$"c)
        If Me.Parameter1 Is Nothing Then text.Append(Me.PluginFunctionName) Else text.Append(CType(Me.Parameter1, PluginCustomFunctionInfo).Name)
        text.Append("("c)
    End Select
    Select Case Me.FunctionCode
      Case NamingFunctionCode.IsNull, NamingFunctionCode.If
        text.Append(NamingConvention.ToString(Me.ConditionTrueRules, descriptiveTags, True, False))
        text.Append(","c)
        text.Append(NamingConvention.ToString(Me.ConditionFalseRules, descriptiveTags, True, False))
        text.Append(")"c)
      Case NamingFunctionCode.Left, NamingFunctionCode.Right, NamingFunctionCode.Mid, NamingFunctionCode.Group, NamingFunctionCode.Pad, NamingFunctionCode.Date
        text.Append(NamingConvention.ToString(Me.Parameter0, descriptiveTags, True, False))
        text.Append(","c)
        text.Append(Me.Parameter1.ToString)
        text.Append(")"c)
      Case NamingFunctionCode.IsMatch
        text.Append(NamingConvention.ToString(Me.Parameter0, descriptiveTags, True, False))
        ' A pattern that is one plain text rule is quoted and escaped; any other pattern is
        ' written as an expression.
        If Me.Parameter1Rules.Length = 1 AndAlso Me.Parameter1Rules(0).Field = TagCode.None AndAlso Me.Parameter1Rules(0).ConditionalRules Is Nothing Then
          text.Append(",""")
          text.Append(Me.GetEscapedQuotedString(NamingConvention.ToString(Me.Parameter1Rules, descriptiveTags, False, False)))
          text.Append(""")")
        Else
          text.Append(","c)
          text.Append(NamingConvention.ToString(Me.Parameter1Rules, descriptiveTags, True, False))
          text.Append(")"c)
        End If
      Case NamingFunctionCode.Contains, NamingFunctionCode.Replace, NamingFunctionCode.RxReplace
        text.Append(NamingConvention.ToString(Me.Parameter0, descriptiveTags, True, False))
        text.Append(","c)
        If Me.FunctionCode = NamingFunctionCode.RxReplace Then
          text.Append(""""c)
          text.Append(Me.GetEscapedQuotedString(NamingConvention.ToString(Me.Parameter1Rules, descriptiveTags, False, False)))
          text.Append(""",""")
          text.Append(Me.GetEscapedQuotedString(NamingConvention.ToString(Me.Parameter2Rules, descriptiveTags, False, False)))
          text.Append(""""c)
        Else
          text.Append(NamingConvention.ToString(Me.Parameter1Rules, descriptiveTags, True, True))
          If Me.FunctionCode = NamingFunctionCode.Replace Then
            text.Append(","c)
            text.Append(NamingConvention.ToString(Me.Parameter2Rules, descriptiveTags, True, False))
          End If
        End If
        text.Append(")"c)
      Case NamingFunctionCode.Split, NamingFunctionCode.RSplit, NamingFunctionCode.RxSplit
        text.Append(NamingConvention.ToString(Me.Parameter0, descriptiveTags, True, False))
        text.Append(","c)
        If Me.FunctionCode = NamingFunctionCode.RxSplit Then
          text.Append(""""c)
          text.Append(Me.GetEscapedQuotedString(NamingConvention.ToString(Me.Parameter1Rules, descriptiveTags, False, False)))
          text.Append(""""c)
        Else
          ' The split separator comes from the stored Parameter1 string, escaped; an RxSplit
          ' pattern is rebuilt from Parameter1Rules, not from the Regex object.
          text.Append(NamingConvention.GetEscapedValue(Me.Parameter1.ToString))
        End If
        text.Append(","c)
        text.Append(Me.Parameter2.ToString)
        text.Append(")"c)
      Case NamingFunctionCode.Sort, NamingFunctionCode.First, NamingFunctionCode.Trim, NamingFunctionCode.Length, NamingFunctionCode.Upper, NamingFunctionCode.Lower, NamingFunctionCode.RomanNumerals, NamingFunctionCode.RemoveSortWords
        text.Append(NamingConvention.ToString(Me.Parameter0, descriptiveTags, True, False))
        text.Append(")"c)
      Case NamingFunctionCode.Plugin
        ' Arguments are separated by commas; with no parameter array the call is written with
        ' empty parentheses.
        If Me.PluginFunctionParameters IsNot Nothing Then
          For i As Integer = 0 To Me.PluginFunctionParameters.Length - 1
            If i > 0 Then text.Append(","c)
            text.Append(NamingConvention.ToString(Me.PluginFunctionParameters(i), descriptiveTags, True, False))
          Next
        End If
        text.Append(")"c)
    End Select
    Return text.ToString
  End Function

End Class
End Namespace
