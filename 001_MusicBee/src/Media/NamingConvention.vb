' Converts a naming template, made of literal text, <Tag> references and $function(...) calls,
' into a flat array of NamingRule elements, and uses those rules in both directions. Parsing goes
' through ParseElements, which first rewrites display titles to tag codes and then recursively
' builds NamingConditionalRule trees for function calls, with ParseCondition reading comparison
' operators. Formatting walks the rules against a MediaFile and appends each element's value and
' then its literal text, reusing a per-thread StringBuilder. DeriveTagsFromUrl runs the other way
' and reads tag values out of a file path by using each rule's literal text as a delimiter. Field
' listing, dependency checks, exclusion cleaning and missing-tag checks all recurse through the
' same nested argument arrays, and ToString writes the rules back as template text.
Option Strict On
Option Explicit On

Imports MusicBee.Settings
Imports MusicBee.Enumerations
Imports System.Text
Imports System.Runtime.CompilerServices

Namespace Media

''' <summary>
''' Instance members work on Rules, while the shared members take a template string or a rule array,
''' so they can also be applied to nested argument lists.
''' </summary>
Friend Class NamingConvention

#Region "Declarations"

  ''' <summary>
  ''' Ordered parsed elements. Each element emits its field or function value first and its Text
  ''' second, so the top-level template "&lt;Artist&gt; - " is one rule with Field Artist and Text "
  ''' - ". The constructors, SetRules and Parse store the array they receive as it is.
  ''' </summary>
  Public Rules As NamingRule()
  ''' <summary>
  ''' One generator is shared by every instance and thread. The Random tag draws from it under
  ''' SyncLock because a System.Random instance must not be used by several threads at once.
  ''' </summary>
  Private Shared randomGenerator As New Random
  ''' <summary>
  ''' Tag codes whose display titles ParseElements rewrites to "&lt;Code&gt;" form before parsing:
  ''' the custom and virtual tags, plus None and Highlight. The shared constructor fills it once.
  ''' </summary>
  Private Shared remapTags As TagCode()
  ''' <summary>
  ''' Message from the last Regex constructor failure in ParseRegularExpression. It is reset to
  ''' Nothing at the start of each top-level parse and is one value for the whole process, not one
  ''' per thread.
  ''' </summary>
  Private Shared lastRegexException As String
  ''' <summary>
  ''' Reusable output buffer for the instance GetFormatedValue overloads. ThreadStatic gives each
  ''' thread its own field, which starts as Nothing on every thread, so those overloads create it
  ''' lazily.
  ''' </summary>
  <ThreadStatic()> Protected Shared formatedValue As StringBuilder

#End Region

#Region "Initialization"

  ''' <summary>
  ''' Runs once before the class is first used, so remapTags is filled before any parse reads it.
  ''' </summary>
  Shared Sub New()

    Dim lookup As New List(Of TagCode)
    lookup.AddRange(File.Tagging.CustomTags.AllTagCodes)
    lookup.AddRange(File.Tagging.VirtualTags.AllTagCodes)
    lookup.Add(TagCode.None)
    lookup.Add(TagCode.Highlight)
    remapTags = lookup.ToArray

  End Sub

  ''' <summary>
  ''' Starts with an empty array, so Rules.Length and the loops over Rules work before Parse is
  ''' called.
  ''' </summary>
  Public Sub New()
    Me.Rules = {}
  End Sub

  Public Sub New(ByVal rules As NamingRule())
    Me.Rules = rules
  End Sub

  Public Sub SetRules(ByVal rules As NamingRule())
    Me.Rules = rules
  End Sub

  ''' <summary>
  ''' The copy gets a new array filled with each rule's Clone result, so replacing entries in the
  ''' copy does not touch this instance. With zero rules, ReDim to -1 yields an empty array.
  ''' </summary>
  Public Function Clone() As NamingConvention

    Dim copy As New NamingConvention
    ReDim copy.Rules(Me.Rules.Length - 1)
    For index As Integer = 0 To Me.Rules.Length - 1
      copy.Rules(index) = Me.Rules(index).Clone
    Next
    Return copy

  End Function

#End Region

#Region "Methods"

  ''' <summary>
  ''' After a parse rejects an $IsMatch, $RxReplace or $RxSplit pattern, this holds the Regex error
  ''' message; it is Nothing when the last parse hit no regex error.
  ''' </summary>
  Public Shared Function GetLastRegExError() As String
    Return NamingConvention.lastRegexException
  End Function

  ''' <summary>
  ''' Leading and trailing whitespace is dropped before parsing. An unparsable template does not
  ''' throw; it becomes a single literal-text rule (see GetRules).
  ''' </summary>
  Public Sub Parse(ByVal template As String)
    Me.Rules = NamingConvention.GetRules(template.Trim)
  End Sub

  ''' <summary>
  ''' The function tree is returned only when the template parses to exactly one element, e.g.
  ''' "$if(&lt;Artist&gt;=X,a,b)" or the same call with text after it, since trailing text joins the
  ''' call's rule. Text before the call, or a second tag or call, yields more than one rule and
  ''' gives Nothing.
  ''' </summary>
  Public Shared Function GetConditionalRules(ByVal template As String) As NamingConditionalRule
    Dim parsedRules As NamingRule() = NamingConvention.GetRules(template)
    If parsedRules.Length <> 1 Then Return Nothing
    Return parsedRules(0).ConditionalRules
  End Function

  ''' <summary>
  ''' A parse failure is not reported. The whole template comes back as one rule with no field and
  ''' the template as its text, so formatting emits it as plain text. Use Validate to learn whether
  ''' and where parsing failed.
  ''' </summary>
  Public Shared Function GetRules(ByVal template As String) As NamingRule()

    Dim parsedRules As New List(Of NamingRule)
    If NamingConvention.ParseElements(template, parsedRules) <> -1 Then
      Return {New NamingRule(TagCode.None, template)}
    End If
    Return parsedRules.ToArray

  End Function

  ''' <summary>
  ''' Returns the distinct tag codes referenced in the rules, including inside function arguments.
  ''' HashSet order is unspecified, so the array's order carries no meaning.
  ''' </summary>
  Public Function GetFields() As TagCode()

    Dim lookup As New HashSet(Of TagCode)
    NamingConvention.GetFields(Me.Rules, lookup)

    Dim codes(lookup.Count - 1) As TagCode
    lookup.CopyTo(codes)
    Return codes

  End Function

  ''' <summary>
  ''' Recurses through the CompareFrom, CompareTo, ConditionTrue, ConditionFalse, Parameter1 and
  ''' Parameter2 arrays of each function. TagCode.None entries, which mark text and function
  ''' elements, are not added.
  ''' </summary>
  Private Shared Sub GetFields(ByVal rules As NamingRule(), ByVal lookup As HashSet(Of TagCode))

    For Each rule As NamingRule In rules
      If rule.Field <> TagCode.None Then lookup.Add(rule.Field)
      If rule.ConditionalRules IsNot Nothing Then
        Dim cr = rule.ConditionalRules
        If cr.CompareFromRules IsNot Nothing Then NamingConvention.GetFields(cr.CompareFromRules, lookup)
        If cr.CompareToRules IsNot Nothing Then NamingConvention.GetFields(cr.CompareToRules, lookup)
        If cr.ConditionFalseRules IsNot Nothing Then NamingConvention.GetFields(cr.ConditionFalseRules, lookup)
        If cr.ConditionTrueRules IsNot Nothing Then NamingConvention.GetFields(cr.ConditionTrueRules, lookup)
        If cr.Parameter1Rules IsNot Nothing Then NamingConvention.GetFields(cr.Parameter1Rules, lookup)
        If cr.Parameter2Rules IsNot Nothing Then NamingConvention.GetFields(cr.Parameter2Rules, lookup)
      End If
    Next

  End Sub

  ''' <summary>
  ''' Alters the rules in place. Each reference to excludeField, in the rules and in the nested
  ''' arrays Clean visits, becomes TagCode.None, so that element contributes no field value. The
  ''' result is False when at least one reference was found.
  ''' </summary>
  Public Shared Function ValidateAndClean(ByVal rules As NamingRule(), ByVal excludeField As TagCode) As Boolean

    Dim valid As Boolean = True
    NamingConvention.Clean(rules, excludeField, valid)
    Return valid

  End Function

  ''' <summary>
  ''' isValid is ByRef and is only ever set to False, so a hit anywhere in the recursion reaches
  ''' ValidateAndClean. Nothing arrays are skipped here rather than by the callers.
  ''' </summary>
  Private Shared Sub Clean(ByVal rules As NamingRule(), ByVal excludeField As TagCode, ByRef isValid As Boolean)

    If rules IsNot Nothing Then
      For index As Integer = 0 To rules.Length - 1
        If rules(index).Field = excludeField Then
          isValid = False
          rules(index).Field = TagCode.None
        End If
        Dim condition As NamingConditionalRule = rules(index).ConditionalRules
        If condition IsNot Nothing Then
          NamingConvention.Clean(condition.CompareFromRules, excludeField, isValid)
          NamingConvention.Clean(condition.CompareToRules, excludeField, isValid)
          NamingConvention.Clean(condition.ConditionFalseRules, excludeField, isValid)
          NamingConvention.Clean(condition.ConditionTrueRules, excludeField, isValid)
          NamingConvention.Clean(condition.Parameter1Rules, excludeField, isValid)
          NamingConvention.Clean(condition.Parameter2Rules, excludeField, isValid)
        End If
      Next
    End If

  End Sub

  ''' <summary>
  ''' Returns -1 when the template parses and does not use excludeField, the character index where
  ''' parsing stopped when it fails, or Integer.MaxValue when it parses but references excludeField.
  ''' The index refers to the template after display titles have been remapped to codes. With
  ''' excludeField None, the field check is skipped.
  ''' </summary>
  Public Shared Function Validate(ByVal template As String, Optional ByVal excludeField As TagCode = TagCode.None) As Integer

    Dim parsedRules As New List(Of NamingRule)
    Dim errorIndex As Integer = NamingConvention.ParseElements(template, parsedRules)
    If errorIndex <> -1 OrElse excludeField = TagCode.None Then Return errorIndex

    If NamingConvention.ValidateAndClean(parsedRules.ToArray, excludeField) Then Return -1
    Return Integer.MaxValue

  End Function

  ''' <summary>
  ''' Top-level parser entry: returns -1 on success, otherwise the character index where the
  ''' recursive parse gave up.
  ''' </summary>
  Private Shared Function ParseElements(ByVal template As String, ByVal rules As List(Of NamingRule)) As Integer

    'remap tag codes from display title to their official string, case insensitive
    NamingConvention.lastRegexException = Nothing
    ' Display titles of the remapped tags are rewritten to "<Code>" so that Fields.TryParse can
    ' resolve them later; matching ignores case.
    For index = 0 To NamingConvention.remapTags.Length - 1
      Dim code = NamingConvention.remapTags(index)
      Dim displayTitle As String = "<" & Fields.GetDisplayTitle(code) & ">"
      Dim codeString As String = "<" & code.ToString & ">"
      ' Skipped when the title and the code already agree ignoring case. The replacement would
      ' still match the title, and the Do loop would never end.
      If String.Compare(displayTitle, codeString, StringComparison.OrdinalIgnoreCase) <> 0 Then
        Do
          Dim match As Integer = template.IndexOf(displayTitle, StringComparison.OrdinalIgnoreCase)
          If match = -1 Then Exit Do
          ' String.Replace is ordinal and case-sensitive, so it replaces every occurrence that has
          ' the exact casing found at match. Other casings remain and are found by the next
          ' IndexOf pass.
          template = template.Replace(template.Substring(match, displayTitle.Length), codeString)
        Loop
      End If
    Next

    Dim startCharIndex As Integer = 0
    ' At the top level an empty result is allowed, literal text keeps its spaces, and there is no
    ' terminator, so parsing runs to the end of the template. charIndex is ByRef and reports where
    ' a failure stopped.
    If NamingConvention.ParseElements(template, startCharIndex, True, False, New Char() {}, rules) Then
      Return -1
    End If
    Return startCharIndex

  End Function

  ''' <summary>
  ''' Parses elements from charIndex until one of expectedTerminator starts an element, which is
  ''' then consumed, or until the template ends. One NamingRule is appended per element. An element
  ''' is an optional &lt;Tag&gt;, &lt;func(...)&gt; or $func(...) followed by literal text up to the
  ''' next special character. Function arguments are parsed by recursing with their separator as the
  ''' terminator. nullAllowed decides whether an empty list counts as success, and trimTextPadding
  ''' drops trailing whitespace from argument text. Returns False on a syntax error, leaving
  ''' charIndex near where it stopped.
  ''' </summary>
  Private Shared Function ParseElements(ByVal template As String, _
                                        ByRef charIndex As Integer, _
                                        ByVal nullAllowed As Boolean, _
                                        ByVal trimTextPadding As Boolean, _
                                        ByVal expectedTerminator As Char(), _
                                        ByVal rules As List(Of NamingRule)) As Boolean

    Dim noTextLength As Boolean = True
    ' These characters end a run of literal text: backslash (the path separator), the starts of
    ' tags and functions, the caller's terminators, and the quote that opens a literal section.
    Dim specialCharacters As New List(Of Char)({"\"c, "<"c, "$"c})
    specialCharacters.AddRange(expectedTerminator)
    specialCharacters.Add(""""c)
    Dim specialCharactersArray = specialCharacters.ToArray

    While charIndex < template.Length

      'stop if an expected token was reached
      If (nullAllowed OrElse Not noTextLength) AndAlso Array.IndexOf(expectedTerminator, template.Chars(charIndex)) <> -1 Then Exit While
      ' When nullAllowed is False, the terminator test above does not apply to the first element,
      ' so an argument cannot end before anything is read. An empty argument then produces no rule
      ' and fails at the end of this function.
      noTextLength = False

      'generate a new rule object
      Dim rule As New NamingRule(TagCode.None)
      Dim startChar As Char = template.Chars(charIndex)

      Select Case startChar
        Case "<"c, "$"c

          'tag or custom function is expected... advance to next char
          charIndex += 1
          Dim start As Integer = charIndex

          'determine if it is a custom function
          Dim nameEnd = template.IndexOfAny({"("c, ">"c}, start)
          If nameEnd = -1 Then Return False
          charIndex = nameEnd

          If template.Chars(charIndex) = "("c Then

            'function call detected - determine function type
            Dim functionName = template.Substring(start, charIndex - start)
            Dim functionCode As NamingFunctionCode
            Dim pluginName As String = Nothing
            Dim pluginFunctionInfo As PluginCustomFunctionInfo = Nothing
            ' Function names match case-insensitively, so "$IF(" and "$if(" are the same. A name
            ' not in this chain is treated as a plugin function.
            If String.Compare(functionName, "isnull", StringComparison.OrdinalIgnoreCase) = 0 Then
              functionCode = NamingFunctionCode.IsNull
            ElseIf String.Compare(functionName, "if", StringComparison.OrdinalIgnoreCase) = 0 Then
              functionCode = NamingFunctionCode.If
            ElseIf String.Compare(functionName, "trim", StringComparison.OrdinalIgnoreCase) = 0 Then
              functionCode = NamingFunctionCode.[Trim]
            ElseIf String.Compare(functionName, "upper", StringComparison.OrdinalIgnoreCase) = 0 Then
              functionCode = NamingFunctionCode.Upper
            ElseIf String.Compare(functionName, "lower", StringComparison.OrdinalIgnoreCase) = 0 Then
              functionCode = NamingFunctionCode.Lower
            ElseIf String.Compare(functionName, "romannumerals", StringComparison.OrdinalIgnoreCase) = 0 Then
              functionCode = NamingFunctionCode.RomanNumerals
            ElseIf String.Compare(functionName, "pad", StringComparison.OrdinalIgnoreCase) = 0 Then
              functionCode = NamingFunctionCode.Pad
            ElseIf String.Compare(functionName, "group", StringComparison.OrdinalIgnoreCase) = 0 Then
              functionCode = NamingFunctionCode.Group
            ElseIf String.Compare(functionName, "sort", StringComparison.OrdinalIgnoreCase) = 0 Then
              functionCode = NamingFunctionCode.Sort
            ElseIf String.Compare(functionName, "removesortwords", StringComparison.OrdinalIgnoreCase) = 0 Then
              functionCode = NamingFunctionCode.RemoveSortWords
            ElseIf String.Compare(functionName, "first", StringComparison.OrdinalIgnoreCase) = 0 Then
              functionCode = NamingFunctionCode.[First]
            ElseIf String.Compare(functionName, "left", StringComparison.OrdinalIgnoreCase) = 0 Then
              functionCode = NamingFunctionCode.Left
            ElseIf String.Compare(functionName, "mid", StringComparison.OrdinalIgnoreCase) = 0 Then
              functionCode = NamingFunctionCode.Mid
            ElseIf String.Compare(functionName, "right", StringComparison.OrdinalIgnoreCase) = 0 Then
              functionCode = NamingFunctionCode.Right
            ElseIf String.Compare(functionName, "ismatch", StringComparison.OrdinalIgnoreCase) = 0 Then
              functionCode = NamingFunctionCode.IsMatch
            ElseIf String.Compare(functionName, "contains", StringComparison.OrdinalIgnoreCase) = 0 Then
              functionCode = NamingFunctionCode.Contains
            ElseIf String.Compare(functionName, "replace", StringComparison.OrdinalIgnoreCase) = 0 Then
              functionCode = NamingFunctionCode.Replace
            ElseIf String.Compare(functionName, "rxreplace", StringComparison.OrdinalIgnoreCase) = 0 Then
              functionCode = NamingFunctionCode.RxReplace
            ElseIf String.Compare(functionName, "split", StringComparison.OrdinalIgnoreCase) = 0 Then
              functionCode = NamingFunctionCode.Split
            ElseIf String.Compare(functionName, "rxsplit", StringComparison.OrdinalIgnoreCase) = 0 Then
              functionCode = NamingFunctionCode.RxSplit
            ElseIf String.Compare(functionName, "rsplit", StringComparison.OrdinalIgnoreCase) = 0 Then
              functionCode = NamingFunctionCode.RSplit
            ElseIf String.Compare(functionName, "date", StringComparison.OrdinalIgnoreCase) = 0 Then
              functionCode = NamingFunctionCode.Date
            ElseIf String.Compare(functionName, "and", StringComparison.OrdinalIgnoreCase) = 0 Then
              functionCode = NamingFunctionCode.And
            ElseIf String.Compare(functionName, "or", StringComparison.OrdinalIgnoreCase) = 0 Then
              functionCode = NamingFunctionCode.Or
            Else
              ' pluginFunctionInfo stays Nothing when no registered plugin function has this name;
              ' the arguments are then read below without a known count.
              functionCode = NamingFunctionCode.Plugin
              pluginName = functionName
              If Not PluginManager.CustomFunctions.TryGetValue(pluginName, pluginFunctionInfo) Then pluginFunctionInfo = Nothing
            End If

            'parse arguments of function
            charIndex += 1
            NamingConvention.SkipWhitespace(template, charIndex)
            Dim conditionalRule As New NamingConditionalRule
            conditionalRule.FunctionCode = functionCode
            rule.ConditionalRules = conditionalRule

            Select Case functionCode
              ' Both functions take a test, a true branch and a false branch, e.g.
              ' "$if(<Artist>=X,yes,no)". The branches may be empty (nullAllowed True) and keep
              ' their spaces, while the test is trimmed.
              Case NamingFunctionCode.If, NamingFunctionCode.IsNull

                Dim compareFromRules As New List(Of NamingRule)
                If functionCode = NamingFunctionCode.IsNull Then
                  ' $IsNull's first argument is the value being tested and must contain at least
                  ' one element.
                  If Not NamingConvention.ParseElements(template, charIndex, False, True, {","c}, compareFromRules) OrElse compareFromRules.Count = 0 Then
                    Return False
                  End If
                  conditionalRule.CompareFromRules = compareFromRules.ToArray
                  conditionalRule.ComparisonType = QueryComparisonType.IsNull
                  conditionalRule.CompareToRules = Nothing
                Else
                  ' $If's first argument is a comparison such as "<TrackNo> >= 10"; ParseCondition
                  ' consumes it up to and including the ",".
                  If Not NamingConvention.ParseCondition(template, charIndex, conditionalRule, ","c) Then
                    Return False
                  End If
                End If

                Dim conditionTrueRules As New List(Of NamingRule)
                If Not NamingConvention.ParseElements(template, charIndex, True, False, {","c}, conditionTrueRules) Then Return False
                conditionalRule.ConditionTrueRules = conditionTrueRules.ToArray

                Dim conditionFalseRules As New List(Of NamingRule)
                If Not NamingConvention.ParseElements(template, charIndex, True, False, {")"c}, conditionFalseRules) Then Return False
                conditionalRule.ConditionFalseRules = conditionFalseRules.ToArray

                'advance to next char
                If startChar = "<" Then
                  ' In the "<if(...)>" form the closing ">" is required and consumed. In the
                  ' "$if(...)" form nothing is expected after ")".
                  If charIndex >= template.Length OrElse template.Chars(charIndex) <> ">"c Then Return False
                  charIndex += 1
                End If

              ' $and and $or take two comparisons. The first is stored on this rule, and the
              ' second, which ends at ")", is stored in Parameter1 as its own
              ' NamingConditionalRule.
              Case NamingFunctionCode.And, NamingFunctionCode.Or

                If Not NamingConvention.ParseCondition(template, charIndex, conditionalRule, ","c) Then
                  Return False
                End If

                Dim subCondition As New NamingConditionalRule
                If Not NamingConvention.ParseCondition(template, charIndex, subCondition, ")"c) Then
                  Return False
                End If
                conditionalRule.Parameter1 = subCondition

              ' These calls take a value of one or more elements and a second argument that must
              ' be exactly one element; the second argument is interpreted per function below.
              Case NamingFunctionCode.Left, NamingFunctionCode.Pad, NamingFunctionCode.Mid, _
                   NamingFunctionCode.[Group], NamingFunctionCode.Right, NamingFunctionCode.Date, _
                   NamingFunctionCode.Contains, NamingFunctionCode.IsMatch

                Dim param0 As New List(Of NamingRule)
                If Not NamingConvention.ParseElements(template, charIndex, False, True, {","c}, param0) OrElse param0.Count = 0 Then
                  Return False
                End If
                conditionalRule.Parameter0 = param0.ToArray

                Dim param1 As New List(Of NamingRule)
                ' Count <> 1 rejects a second argument that starts with text and then adds a tag,
                ' such as "x<TrackNo>". A plain literal, or one tag or nested call with the text
                ' after it, is a single element.
                If Not NamingConvention.ParseElements(template, charIndex, False, True, {")"c}, param1) OrElse param1.Count <> 1 Then
                  Return False
                End If
                Select Case functionCode

                  Case NamingFunctionCode.[Contains]
                    conditionalRule.Parameter1Rules = param1.ToArray

                  Case NamingFunctionCode.[Date]

                    ' Template date letters are mapped to .NET custom format letters: "m" becomes
                    ' "M" (month), then "n" becomes "m" (minutes), so "yyyy-mm-dd hh:nn" is stored
                    ' as "yyyy-MM-dd hh:mm". Swapping the two Replace calls would turn the minutes
                    ' into months as well.
                    Dim value = param1(0).Text.Trim.Replace("m"c, "M"c).Replace("n"c, "m"c)
                    If String.IsNullOrEmpty(value) Then Return False
                    conditionalRule.Parameter1 = value

                  Case Else

                    If functionCode = NamingFunctionCode.IsMatch Then
                      If Not NamingConvention.ParseRegularExpression(conditionalRule, param1.ToArray) Then
                        Return False
                      End If

                    Else
                      Dim numericTerm As Integer
                      ' Left, Pad, Mid, Group and Right need a positive whole number, so "0", "-1"
                      ' or "abc" make the template invalid. Integer.TryParse accepts surrounding
                      ' whitespace, so ", 3" works.
                      If Not Integer.TryParse(param1(0).Text, numericTerm) OrElse numericTerm <= 0 Then Return False
                      conditionalRule.Parameter1 = numericTerm
                    End If

                End Select

                'advance to next char
                If startChar = "<"c AndAlso charIndex < template.Length AndAlso template.Chars(charIndex) = ">"c Then
                  ' In the "<left(...)>" form, a trailing ">" is consumed when present but is not
                  ' required.
                  charIndex += 1
                End If

              ' Split-style calls take a value, a separator and a count. The count is read as raw
              ' text up to the next ")" rather than parsed as elements, so it cannot hold a tag or
              ' a nested call.
              Case NamingFunctionCode.Split, NamingFunctionCode.RSplit, NamingFunctionCode.RxSplit

                Dim param0 As New List(Of NamingRule)
                If Not NamingConvention.ParseElements(template, charIndex, False, True, {","c}, param0) OrElse param0.Count = 0 Then
                  Return False
                End If
                conditionalRule.Parameter0 = param0.ToArray

                Dim param1 As New List(Of NamingRule)
                ' The separator must be a single element. A space separator has to be quoted, as "
                ' ", because unquoted argument text is trimmed to nothing and the argument then
                ' counts as empty.
                If Not NamingConvention.ParseElements(template, charIndex, False, True, {","c}, param1) OrElse param1.Count <> 1 Then
                  Return False
                End If
                If functionCode = NamingFunctionCode.RxSplit Then
                  If Not NamingConvention.ParseRegularExpression(conditionalRule, param1.ToArray) Then
                    Return False
                  End If
                Else
                  conditionalRule.Parameter1 = param1(0).Text
                End If

                Dim closeIndex = template.IndexOf(")"c, charIndex)
                If closeIndex = -1 Then Return False

                Dim count As Integer
                ' Any integer is accepted here, including zero or a negative number. charIndex
                ' then moves past the ")".
                If Not Integer.TryParse(template.Substring(charIndex, closeIndex - charIndex), count) Then Return False
                conditionalRule.Parameter2 = count
                charIndex = closeIndex + 1

              ' Replace-style calls take a value, a search term (a regex for RxReplace) and a
              ' replacement.
              Case NamingFunctionCode.Replace, NamingFunctionCode.RxReplace

                Dim param0 As New List(Of NamingRule)
                If Not NamingConvention.ParseElements(template, charIndex, False, True, {","c}, param0) OrElse param0.Count = 0 Then
                  Return False
                End If
                conditionalRule.Parameter0 = param0.ToArray

                Dim param1 As New List(Of NamingRule)
                If Not NamingConvention.ParseElements(template, charIndex, False, True, {","c}, param1) OrElse param1.Count = 0 Then
                  Return False
                End If
                If functionCode = NamingFunctionCode.RxReplace Then
                  If Not NamingConvention.ParseRegularExpression(conditionalRule, param1.ToArray) Then
                    Return False
                  End If
                Else
                  conditionalRule.Parameter1Rules = param1.ToArray
                End If

                Dim param2 As New List(Of NamingRule)
                ' The replacement is parsed with nullAllowed True, so "$replace(<Artist>,x,)"
                ' removes every match.
                If Not NamingConvention.ParseElements(template, charIndex, True, True, {")"c}, param2) Then
                  Return False
                End If
                conditionalRule.Parameter2Rules = param2.ToArray

              ' Single-argument functions: the argument runs to ")" and must not be empty.
              Case NamingFunctionCode.[Sort], NamingFunctionCode.[First], NamingFunctionCode.[Trim], _
                   NamingFunctionCode.Length, NamingFunctionCode.Upper, NamingFunctionCode.Lower, _
                   NamingFunctionCode.RomanNumerals, NamingFunctionCode.RemoveSortWords

                Dim param0 As New List(Of NamingRule)
                If Not NamingConvention.ParseElements(template, charIndex, False, True, {")"c}, param0) OrElse param0.Count = 0 Then
                  Return False
                End If
                conditionalRule.Parameter0 = param0.ToArray

              Case NamingFunctionCode.Plugin

                ' Parameter1 holds the registered function's info, or Nothing for an unregistered
                ' name.
                conditionalRule.Parameter1 = pluginFunctionInfo
                If pluginFunctionInfo Is Nothing Then
                  conditionalRule.PluginFunctionName = pluginName
                  Dim parameters As New List(Of NamingRule())
                  ' For an unregistered name, comma-separated arguments are read until one ends
                  ' with ")". ParseElements leaves charIndex just past the terminator it consumed,
                  ' so the character before charIndex shows which terminator ended the argument.
                  Do
                    Dim argumentRules As New List(Of NamingRule)
                    If Not NamingConvention.ParseElements(template, charIndex, False, True, {","c, ")"c}, argumentRules) Then
                      Return False
                    End If
                    parameters.Add(argumentRules.ToArray)

                  Loop While template.Chars(charIndex - 1) <> ")"c
                  conditionalRule.PluginFunctionParameters = parameters.ToArray

                Else
                  ' A registered function gets exactly ParameterValues.Length arguments. Earlier
                  ' arguments must end with ","; the last one may stop at either terminator but
                  ' must end with ")", so an extra argument makes the template invalid rather than
                  ' being ignored.
                  Dim parameterCount As Integer = pluginFunctionInfo.ParameterValues.Length
                  ReDim conditionalRule.PluginFunctionParameters(parameterCount - 1)
                  For parameter As Integer = 0 To parameterCount - 1
                    Dim argumentRules As New List(Of NamingRule)
                    If Not NamingConvention.ParseElements(template, charIndex, False, True, If(parameter < parameterCount - 1, {","c}, {","c, ")"c}), argumentRules) Then
                      Return False
                    End If
                    If parameter = parameterCount - 1 AndAlso template.Chars(charIndex - 1) <> ")"c Then Return False
                    conditionalRule.PluginFunctionParameters(parameter) = argumentRules.ToArray
                  Next
                End If

            End Select

          ElseIf startChar = "$" Then

            'dollar sign is invalid for regular tags
            Return False
          Else

            'non-custom function tag
            If Not NamingConvention.TryParseField(template, start, charIndex, rule.Field) Then
              Return False
            End If
            charIndex += 1
          End If

        Case Else
          'find the unquoted text
      End Select

      'skip past text
      Dim endsWithQuote As Boolean = False
      ' This is the literal text that follows the tag or call, or the whole element when it did
      ' not start with "<" or "$".
      If charIndex < template.Length Then
        Dim start As Integer = charIndex

        'when the element starts with a quote, don't trim whitespace
        If startChar = """" Then trimTextPadding = False

        'find the end of the text
        Do
          ' Jumps to the next special character. A quote found here opens a literal section that
          ' is skipped whole, so commas, brackets and "<" inside quotes remain text.
          charIndex = template.IndexOfAny(specialCharactersArray, charIndex)

          'if special char is a quote char, this must be a quote pair
          If charIndex <> -1 AndAlso template.Chars(charIndex) = """"c Then
            endsWithQuote = True
            Do
              ' Finds the closing quote, skipping any quote written as \" inside the section. If
              ' none is found, the loop exits with -1 and the rest of the template becomes text.
              charIndex = template.IndexOf(""""c, charIndex + 1)
            Loop While charIndex <> -1 AndAlso template.Chars(charIndex - 1) = "\"c
            If charIndex = -1 Then Exit Do
            charIndex += 1
          Else
            Exit Do
          End If
        Loop

        Dim unquotedText As String = Nothing
        ' -1 means no special character remains or a quote was left open: everything up to the end
        ' is text.
        If charIndex = -1 Then

          'end of line found - add all the remaining text and exit loop
          If start < template.Length Then
            unquotedText = template.Substring(start, template.Length - start)
          End If
          charIndex = template.Length
        ElseIf template.Chars(charIndex) = "\"c Then

          'escaped character found - skip past the character's text
          charIndex += 1
          ' An unquoted backslash ends the element and stays as the last character of its text;
          ' the next character starts a new element. Each such rule therefore marks one folder
          ' boundary, which IsAnyMissingTags and DeriveTagsFromUrl count.
          unquotedText = template.Substring(start, charIndex - start)
        Else

          ' Inside function arguments, trailing whitespace before the stopping character is
          ' dropped, so "X , y" yields "X". The flag is ByVal, so once an element starting with a
          ' quote is seen, trimming stays off for the rest of this call.
          If trimTextPadding Then

            'quoted pair not found here - add all the text without padding chars
            Dim textEnd = charIndex - 1
            While textEnd >= start AndAlso Char.IsWhiteSpace(template.Chars(textEnd))
              textEnd -= 1
            End While
            If textEnd >= start Then
              unquotedText = template.Substring(start, textEnd + 1 - start)
            End If

          ElseIf charIndex > start Then

            'quoted pair not found here - add all the text
            unquotedText = template.Substring(start, charIndex - start)
          End If

        End If

        'assign the text to the rule
        If unquotedText IsNot Nothing Then rule.Text &= NamingConvention.StripQuotePairsFromText(unquotedText)
      End If

      'add rule to list, if reason to
      If rule.Field <> TagCode.None OrElse rule.Text.Length > 0 OrElse rule.ConditionalRules IsNot Nothing OrElse endsWithQuote Then
        ' An element is kept if it has a field, text or function, or if it contained a quote pair.
        ' An argument written as "" therefore produces an empty-text rule and counts as present.
        rules.Add(rule)
      End If

    End While

    ' With no terminator (the top level), reaching the end is success; otherwise running out of
    ' template means the terminator is missing. On success the terminator is consumed, and an
    ' empty result is accepted only when nullAllowed is True.
    If expectedTerminator.Length = 0 Then Return True
    If charIndex >= template.Length Then Return False
    charIndex += 1
    Return If(rules.Count > 0, True, nullAllowed)

  End Function

  ''' <summary>
  ''' Keeps the pattern's rules for later text output and compiles only the first element's literal
  ''' Text as a case-insensitive Regex; a tag inside the pattern is not expanded.
  ''' </summary>
  Private Shared Function ParseRegularExpression(ByVal conditionalRule As NamingConditionalRule, ByVal param1 As NamingRule()) As Boolean
    conditionalRule.Parameter1Rules = param1
    Try
      conditionalRule.Parameter1 = New System.Text.RegularExpressions.Regex(param1(0).Text, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
      Return True
    Catch ex As Exception
      ' The message is kept for GetLastRegExError and the parse fails.
      NamingConvention.lastRegexException = ex.Message
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Reads "left op right" into conditionalRule, with right ending at expectedTerminator. A left
  ''' operand that ends at "," is instead used alone as a logical-function condition. Operators are
  ''' =, !=, &lt;, &lt;=, &gt; and &gt;=. The left operand may begin with a tag because the
  ''' terminator check does not apply to the first element; after that, a "&lt;" ends the operand,
  ''' so "&lt;TrackNo&gt;&lt;10" means TrackNo less than 10.
  ''' </summary>
  Private Shared Function ParseCondition(ByVal template As String, _
                                         ByRef charIndex As Integer, _
                                         ByVal conditionalRule As NamingConditionalRule, _
                                         ByVal expectedTerminator As Char) As Boolean

    Dim compareFromRules As New List(Of NamingRule)
    If Not NamingConvention.ParseElements(template, charIndex, False, True, {"<"c, "!"c, "="c, ">"c, ","c}, compareFromRules) OrElse compareFromRules.Count = 0 Then
      Return False
    End If

    'step back to the terminating char
    charIndex -= 1
    ' ParseElements has already consumed the operator character; stepping back lets the code below
    ' read it.
    If charIndex >= template.Length Then Return False

    Dim comparisonType As QueryComparisonType
    ' A "," means there is no operator. The left operand alone is the condition, and the comma is
    ' consumed here, as the operator path's right operand consumes expectedTerminator.
    If template.Chars(charIndex) = ","c Then

      'logical function - without parameter
      comparisonType = QueryComparisonType.LogicalFunction
      conditionalRule.SetComparison(compareFromRules.ToArray, comparisonType)

      'advance to next char
      charIndex += 1

    Else

      Select Case template.Chars(charIndex)
        Case "="c
          'IS
          comparisonType = QueryComparisonType.Is
        Case "<"c
          ' Two-character operators are found by peeking one character ahead; the extra step
          ' consumes the "=".
          If charIndex < template.Length - 1 AndAlso template.Chars(charIndex + 1) = "="c Then
            'LESS THAN OR EQUAL
            charIndex += 1
            comparisonType = QueryComparisonType.LessThanEqual
          Else
            'LESS THAN
            comparisonType = QueryComparisonType.LessThan
          End If
        Case ">"c
          If charIndex < template.Length - 1 AndAlso template.Chars(charIndex + 1) = "="c Then
            'GREATER THAN OR EQUAL
            charIndex += 1
            comparisonType = QueryComparisonType.GreaterThanEqual
          Else
            'GREATER THAN
            comparisonType = QueryComparisonType.GreaterThan
          End If
        Case "!"c
          If charIndex < template.Length - 1 AndAlso template.Chars(charIndex + 1) = "="c Then
            'IS NOT
            charIndex += 1
            comparisonType = QueryComparisonType.IsNot
          Else
            ' A "!" not followed by "=" is not an operator.
            Return False
          End If
        Case Else
          Return False
      End Select

      'advance to next char
      charIndex += 1
      ' Whitespace after the operator is skipped, so "<TrackNo> >= 10" compares with "10". The
      ' left side's trailing space was already trimmed, and the right operand must not be empty.
      NamingConvention.SkipWhitespace(template, charIndex)
      If charIndex >= template.Length Then Return False

      Dim compareToRules As New List(Of NamingRule)
      If Not NamingConvention.ParseElements(template, charIndex, False, True, {expectedTerminator}, compareToRules) OrElse compareToRules.Count = 0 Then
        Return False
      End If
      conditionalRule.SetComparison(compareFromRules.ToArray, comparisonType, compareToRules.ToArray)
    End If

    Return True

  End Function

  ''' <summary>
  ''' Resolves the name between startIndex and endIndex with Fields.TryParse. An endIndex of -1
  ''' means the closing "&gt;" is searched for first.
  ''' </summary>
  Private Shared Function TryParseField(ByVal template As String, ByVal startIndex As Integer, ByVal endIndex As Integer, ByRef field As TagCode) As Boolean

    If endIndex = -1 Then
      endIndex = template.IndexOf(">"c, startIndex)
      If endIndex = -1 Then Return False
    End If
    Return Fields.TryParse(template.Substring(startIndex, endIndex - startIndex), field)

  End Function

  Private Shared Sub SkipWhitespace(ByVal template As String, ByRef charIndex As Integer)
    While charIndex < template.Length AndAlso Char.IsWhiteSpace(template.Chars(charIndex))
      charIndex += 1
    End While
  End Sub

  ''' <summary>
  ''' Removes the quote marks of each "..." pair and the backslash of each \" escape, keeping the
  ''' content: "say \"hi\"" wrapped in outer quotes becomes say "hi". An opening quote with no
  ''' partner is left in place.
  ''' </summary>
  Private Shared Function StripQuotePairsFromText(ByVal text As String) As String

    Dim start As Integer = 0
    While True

      start = text.IndexOf(""""c, start)
      If start = -1 Then Return text

      ' A \" outside a pair is an escaped quote. Only the backslash is removed, and because the
      ' text shifts left, start now points just past that quote, where the search resumes.
      If start <> 0 AndAlso text.Chars(start - 1) = "\"c Then
        'escaped character found - remove the escape char
        text = text.Remove(start - 1, 1)
        If start < text.Length Then Continue While
        Return text
      End If

      Dim [end] As Integer = start + 1
      Do
        [end] = text.IndexOf(""""c, [end])
        If [end] = -1 Then Return text
        ' Inside a pair, \" is also unescaped. The search for the closing quote restarts at the
        ' same index, which now lies just past the unescaped quote.
        If text.Chars([end] - 1) = "\"c Then
          'escaped character found - remove the escape char
          text = text.Remove([end] - 1, 1)
          If [end] < text.Length Then Continue Do
          Return text
        End If
        Exit Do
      Loop
      ' The closing quote is removed first so start stays valid, then the opening one. Both
      ' removals shift the content left by one, so scanning resumes at end - 1, just past the
      ' content.
      text = text.Remove([end], 1).Remove(start, 1)
      start = [end] - 1
    End While
    Return Nothing

  End Function

  ''' <summary>
  ''' Returns True as soon as one referenced tag is missing, including inside function arguments.
  ''' With excludeFilename, rules after the last one whose text contains a backslash are not
  ''' checked, so only the folder part of a path template counts; a template without a backslash is
  ''' checked whole.
  ''' </summary>
  Public Overridable Function IsAnyMissingTags(ByVal file As MediaFile, Optional ByVal excludeFilename As Boolean = False) As Boolean

    Dim lastRuleIndex As Integer = Me.Rules.Length - 1
    If excludeFilename Then
      For index As Integer = Me.Rules.Length - 1 To 0 Step -1
        If Me.Rules(index).Text.IndexOf("\"c) <> -1 Then
          lastRuleIndex = index
          Exit For
        End If
      Next
    End If

    For index As Integer = 0 To lastRuleIndex
      Dim rule = Me.Rules(index)
      If NamingConvention.IsTagMissing(file, rule.Field) Then Return True
      ' Passing Nothing as the list makes the helper stop at the first missing tag instead of
      ' collecting them.
      If NamingConvention.GetMissingTags(file, rule.ConditionalRules, Nothing) Then Return True
    Next

    Return False

  End Function

  ''' <summary>
  ''' Collects missing field references from every rule. A code can appear more than once when the
  ''' template uses it repeatedly.
  ''' </summary>
  Public Overridable Function GetMissingTags(ByVal file As MediaFile) As List(Of TagCode)

    Dim missingTags As New List(Of TagCode)
    For index As Integer = 0 To Me.Rules.Length - 1
      Dim rule = Me.Rules(index)
      If NamingConvention.IsTagMissing(file, rule.Field) Then missingTags.Add(rule.Field)
      NamingConvention.GetMissingTags(file, rule.ConditionalRules, missingTags)
    Next

    Return missingTags

  End Function

  ''' <summary>
  ''' Guards against Nothing and passes NamingConditionalRule.GetMissingTags' result through; a True
  ''' result stops the callers' loops.
  ''' </summary>
  Private Shared Function GetMissingTags(ByVal file As MediaFile, ByVal conditionalRules As NamingConditionalRule, ByVal missingTags As List(Of TagCode)) As Boolean

    If conditionalRules IsNot Nothing Then
      If conditionalRules.GetMissingTags(file, missingTags) Then
        Return True
      End If
    End If
    Return False

  End Function

  ''' <summary>
  ''' With missingTags Nothing, returns True at the first missing field. With a list, missing fields
  ''' are appended and the walk continues, returning True only when a nested function reports True.
  ''' </summary>
  Public Shared Function GetMissingTags(ByVal file As MediaFile, ByVal rules As NamingRule(), ByVal missingTags As List(Of TagCode)) As Boolean

    If rules IsNot Nothing Then
      For Each rule In rules
        If NamingConvention.IsTagMissing(file, rule.Field) Then
          If missingTags Is Nothing Then Return True
          missingTags.Add(rule.Field)
        End If
        If NamingConvention.GetMissingTags(file, rule.ConditionalRules, missingTags) Then Return True
      Next
    End If
    Return False

  End Function

  Private Shared Function IsTagMissing(ByVal file As MediaFile, ByVal field As TagCode) As Boolean

    Select Case field
      ' Text elements, Rank and Random are never missing: Rank and Random are generated during
      ' formatting, not read from the file.
      Case TagCode.None, TagCode.Rank, TagCode.Random
        Return False
      Case TagCode.DiscAndTrackNo
        ' The combined disc/track tag is missing only when both parts are empty; formatting then
        ' shows "#".
        If file(TagCode.DiscNo).Length = 0 AndAlso _
           file(TagCode.TrackNo).Length = 0 Then Return True
      Case TagCode.FileBitrate
        ' A zero bitrate counts as missing.
        If file.Bitrate.Value = 0 Then Return True
      Case Else
        Dim value As String = file(field)
        If value.Length = 0 Then Return True
        ' A value made only of spaces counts as missing, the same test GetFormatedValue uses to
        ' show Unknown text: "   " is missing but " a" is not.
        If value.Chars(0) = " "c Then
          Dim index As Integer = 1
          While index < value.Length AndAlso value.Chars(index) = " "c
            index += 1
          End While
          If index = value.Length Then Return True
        End If
    End Select
    Return False

  End Function

  Public Function IsDependency(ByVal key As TagCode) As Boolean

    Return NamingConvention.IsDependency(Me.Rules, key)

  End Function

  ''' <summary>
  ''' Same traversal as GetFields, but it stops at the first match. rules must not be Nothing; the
  ''' nested arrays are checked before recursing.
  ''' </summary>
  Private Shared Function IsDependency(ByVal rules As NamingRule(), ByVal key As TagCode) As Boolean

    For index As Integer = 0 To rules.Length - 1
      Dim rule = rules(index)
      If rule.Field = key Then Return True
      If rule.ConditionalRules IsNot Nothing Then
        Dim cr = rule.ConditionalRules
        If cr.CompareFromRules IsNot Nothing AndAlso _
            NamingConvention.IsDependency(cr.CompareFromRules, key) Then Return True
        If cr.CompareToRules IsNot Nothing AndAlso _
            NamingConvention.IsDependency(cr.CompareToRules, key) Then Return True
        If cr.ConditionFalseRules IsNot Nothing AndAlso _
            NamingConvention.IsDependency(cr.ConditionFalseRules, key) Then Return True
        If cr.ConditionTrueRules IsNot Nothing AndAlso _
            NamingConvention.IsDependency(cr.ConditionTrueRules, key) Then Return True
        If cr.Parameter1Rules IsNot Nothing AndAlso _
            NamingConvention.IsDependency(cr.Parameter1Rules, key) Then Return True
        If cr.Parameter2Rules IsNot Nothing AndAlso _
            NamingConvention.IsDependency(cr.Parameter2Rules, key) Then Return True
      End If
    Next
    Return False

  End Function

  ''' <summary>
  ''' Reads tag values back out of the file's path, using each rule's literal text as a delimiter.
  ''' It writes them straight into file and returns the codes it set. For
  ''' "&lt;Artist&gt;\&lt;DiscNo&gt;-&lt;TrackNo&gt;" and X:\Music\Band\1-05.mp3 it sets Artist
  ''' "Band", DiscNo "1" and TrackNo "05".
  ''' </summary>
  Public Function DeriveTagsFromUrl(ByVal file As MediaFile) As List(Of TagCode)

    Dim derivedTags As New List(Of TagCode)
    Dim url As String = CStr(file.Url)
    Dim start As Integer = 0

    ' Without a "." there is no extension to anchor on, so nothing is derived.
    Dim fileExtensionStart As Integer = url.LastIndexOf("."c)
    If fileExtensionStart = -1 Then Return derivedTags

    Dim folderStart As Integer = fileExtensionStart
    ' Starting at the extension's dot, walks back one folder for each rule whose text has a
    ' backslash. In the example this lands on the backslash before "1-05".
    For index As Integer = Me.Rules.Length - 1 To 0 Step -1
      If Me.Rules(index).Text.IndexOf("\"c) <> -1 Then
        folderStart = url.LastIndexOf("\"c, folderStart - 1)
        If folderStart = -1 Then Return derivedTags
      End If
    Next

    ' When the first element is a field, or has no backslash, the first field's own folder is one
    ' more level up: the backslash before "Band" in the example.
    If Me.Rules(0).Text.IndexOf("\"c) = -1 OrElse Me.Rules(0).Field <> TagCode.None Then
      'no slash found in first textual rule, possibly using VolumeLabel tag,
      'so remove one more parent folder from path
      folderStart = url.LastIndexOf("\"c, folderStart - 1)
      If folderStart = -1 Then Return derivedTags
    End If

    ' Keeps only the part the template covers, without the extension: "Band\1-05".
    url = url.Substring(folderStart + 1, fileExtensionStart - folderStart - 1)
    Dim lastField As TagCode
    For index As Integer = 0 To Me.Rules.Length - 1
      Dim rule = Me.Rules(index)
      ' A rule with no delimiter text has already taken the rest of the path but more rules
      ' follow, so the field it set is cleared and matching stops.
      If start = -1 Then
        file(lastField) = ""
        Exit For
      End If

      ' A rule with no delimiter text takes everything that remains, trimmed; in the example
      ' TrackNo gets "05".
      If rule.Text.Length = 0 Then

        'text rule unavailable - use [start...]
        derivedTags.Add(rule.Field)
        file(rule.Field) = url.Substring(start).Trim
        start = -1
      Else
        'text rule available - set its position
        Dim tagTextTerm As String = rule.Text
        If tagTextTerm.Length = 0 Then tagTextTerm = rule.Text

        'find similar text term
        Dim [end] As Integer = url.IndexOf(tagTextTerm, start, StringComparison.OrdinalIgnoreCase)
        ' Matching stops at the first delimiter that cannot be found; tags set before that remain.
        If [end] = -1 Then Exit For
        Dim tagText = url.Substring(start, [end] - start).Trim
        ' The folder value fills Artist when Artist is empty. Otherwise it is stored as
        ' AlbumArtist only when it differs from Artist, and AlbumArtist is cleared when it equals
        ' Artist while AlbumArtistTagged has a value.
        If rule.Field = TagCode.AlbumArtist Then
          'special behaviour for Album Artist
          If Not file.TagHasValue(TagCode.Artist) Then
            file(TagCode.Artist) = tagText
            file(TagCode.AlbumArtist) = ""
            derivedTags.Add(TagCode.Artist)
          ElseIf String.Compare(file(TagCode.Artist), tagText, StringComparison.OrdinalIgnoreCase) <> 0 Then
            file(TagCode.AlbumArtist) = tagText
            derivedTags.Add(TagCode.AlbumArtistTagged)
          ElseIf file(TagCode.AlbumArtistTagged).Length > 0 Then
            file(TagCode.AlbumArtist) = ""
            derivedTags.Add(TagCode.AlbumArtistTagged)
          End If
        ElseIf rule.Field = TagCode.TrackNo OrElse rule.Field = TagCode.DiscNo Then
          ' Disc and track numbers are taken only when the text parses as an integer, and the
          ' original text is stored: "05" stays "05", while "CD1" is skipped.
          Dim numericValue As Integer
          If Integer.TryParse(tagText, numericValue) Then
            derivedTags.Add(rule.Field)
            file(rule.Field) = tagText
          End If
        Else
          derivedTags.Add(rule.Field)
          file(rule.Field) = tagText
        End If
        ' Continues after the delimiter: "-" is found at index 6 of "Band\1-05", so start becomes
        ' 7.
        start = [end] + tagTextTerm.Length

      End If
      lastField = rule.Field
    Next

    Return derivedTags

  End Function

  ''' <summary>
  ''' Resets this thread's builder and fills it. ToString returns a separate string, so the next
  ''' call on the thread can reuse the builder.
  ''' </summary>
  Public Function GetFormatedValue(ByVal file As MediaFile) As String

    Const maxLength As Integer = 255
    Dim formatedValue = NamingConvention.formatedValue
    If formatedValue IsNot Nothing Then
      formatedValue.Length = 0
    Else
      formatedValue = New StringBuilder(maxLength + 1)
      NamingConvention.formatedValue = formatedValue
    End If

    Me.GetFormatedValue(file, False, False, formatedValue, 0)
    Return formatedValue.ToString

  End Function

  ''' <summary>
  ''' Same as the overload above; fillBlanks picks FormatFill or FormatNoFill.
  ''' </summary>
  Public Function GetFormatedValue(ByVal file As MediaFile, ByVal fillBlanks As Boolean) As String

    Const maxLength As Integer = 255
    Dim formatedValue = NamingConvention.formatedValue
    If formatedValue IsNot Nothing Then
      formatedValue.Length = 0
    Else
      formatedValue = New StringBuilder(maxLength + 1)
      NamingConvention.formatedValue = formatedValue
    End If

    Me.GetFormatedValue(file, fillBlanks, False, formatedValue, 0)
    Return formatedValue.ToString

  End Function

  ''' <summary>
  ''' Uses formatType directly and turns file naming off; the shared template overload below calls
  ''' it.
  ''' </summary>
  Private Function GetFormatedValue(ByVal file As MediaFile, ByVal formatType As NamingFieldFormat) As String

    Const maxLength As Integer = 255
    Dim formatedValue = NamingConvention.formatedValue
    If formatedValue IsNot Nothing Then
      formatedValue.Length = 0
    Else
      formatedValue = New StringBuilder(maxLength + 1)
      NamingConvention.formatedValue = formatedValue
    End If

    Me.GetFormatedValue(Me.Rules, file, -1, formatType, False, formatedValue, Nothing)
    Return formatedValue.ToString

  End Function

  ''' <summary>
  ''' Each call parses the template again before formatting.
  ''' </summary>
  Public Shared Function GetFormatedValue(ByVal template As String, ByVal file As MediaFile, ByVal fillBlanks As Boolean) As String

    Dim convention As New NamingConvention
    convention.Parse(template)
    Return convention.GetFormatedValue(file, fillBlanks)

  End Function

  Public Shared Function GetFormatedValue(ByVal template As String, ByVal file As MediaFile, ByVal formatType As NamingFieldFormat) As String

    Dim convention As New NamingConvention
    convention.Parse(template)
    Return convention.GetFormatedValue(file, formatType)

  End Function

  ''' <summary>
  ''' Formats with file naming optionally on. rootPathLength receives the length of the leading
  ''' literal path when the template starts with a drive or UNC root.
  ''' </summary>
  Protected Sub GetFormatedValue(ByVal file As MediaFile, ByVal fillBlanks As Boolean, ByVal applyFileNamingRules As Boolean, ByVal formatedValue As StringBuilder, ByRef rootPathLength As Integer)

    Me.GetFormatedValue(Me.Rules, file, -1, If(fillBlanks, NamingFieldFormat.FormatFill, NamingFieldFormat.FormatNoFill), applyFileNamingRules, formatedValue, rootPathLength)

  End Sub

  Public Shared Sub GetFormatedValue(ByVal rules As NamingRule(), ByVal mediaFile As MediaFile, _
    ByVal sourceFileIndex As Integer, _
    ByVal formatType As NamingFieldFormat, ByVal applyFileNamingRules As Boolean, ByVal formatedValue As StringBuilder, ByRef rootPathLength As Integer)

    Dim detectRootPath As Boolean = False
    For index As Integer = 0 To rules.Length - 1

      Dim rule As NamingRule = rules(index)
      Dim tagValue As String
      ' Text and function elements have no field value. With file naming on, FileName comes from
      ' the path rather than the stored tag.
      If rule.Field = TagCode.None Then
        tagValue = ""
      ElseIf applyFileNamingRules AndAlso rule.Field = TagCode.FileName Then
        tagValue = mediaFile.Url.FilenameWithoutExtension
      Else
        tagValue = mediaFile(rule.Field)
      End If

      If applyFileNamingRules Then
        Dim rootPathFound As Boolean = False
        If index = 0 Then
          If rule.Field = TagCode.None Then
            ' A first text element starting with a drive ("C:\") or UNC ("\\") prefix marks a
            ' fixed root. The builder is cleared, and rootPathLength later grows to cover the
            ' literal text up to the first tag or function. For "D:\Music\<Artist>" it ends as 9,
            ' the length of "D:\Music\".
            If rule.Text.Length > 2 Then
              'look for root path indicator
              If rule.Text.Chars(1) = ":"c AndAlso rule.Text.Chars(2) = "\"c AndAlso Char.IsLetter(rule.Text.Chars(0)) OrElse _
                  rule.Text.StartsWith("\\", StringComparison.Ordinal) Then
                detectRootPath = True
                rootPathLength = rule.Text.Length
                formatedValue.Length = 0
                rootPathFound = True
              End If
            End If
          End If
        End If

        're-map unsupported characters
        If Not rootPathFound Then
          ' Backslashes in non-virtual tag values are replaced with the configured mapped
          ' character, so a tag value cannot add folder levels. Virtual tags keep theirs.
          Select Case File.Tagging.VirtualTags.GetTagIndex(rule.Field)
            Case -1
              'special rule for all textual tags
              If tagValue.IndexOf("\"c) <> -1 Then _
                tagValue = tagValue.Replace("\"c, Settings.EnvironmentConfiguration.MappedInvalidChar("\"c))
            Case Else
              'skip virtual tags
          End Select
        End If

        'skip root path if indicated
        If detectRootPath Then
          ' rootPathLength is fixed when the first tag or function is reached, before its value is
          ' appended, so it counts literal text only.
          If rule.Field <> TagCode.None OrElse rule.ConditionalRules IsNot Nothing Then
            detectRootPath = False
            rootPathLength = formatedValue.Length
          End If
        End If

        'limit the tag's length
        If rule.Field <> TagCode.FileName AndAlso formatType > 0 Then
          ' With file naming on, a positive format value is a maximum tag length; FileName is
          ' exempt. A longer value keeps its first formatLength - 6 characters and gets "~" plus
          ' the hex of a case-insensitive hash. For example, a limit of 40 and a 50-character
          ' value gives 34 characters, "~", then the hash digits.
          Dim formatLength As Integer = CInt(formatType)
          If tagValue.Length > formatLength Then
            tagValue = String.Concat(tagValue.Substring(0, formatLength - 6), _
                                     "~", Hex(StringComparer.OrdinalIgnoreCase.GetHashCode(tagValue)))
          End If
        End If

      End If
      ' Raw skips the per-tag formatting, Unknown text and escaping below; the trailing Text is
      ' still appended afterwards.
      If formatType = NamingFieldFormat.Raw Then

        'no special char could get joined to the field value inside a conditional rule
        If rule.ConditionalRules Is Nothing Then
          formatedValue.Append(tagValue)
        Else
          formatedValue.Append(rule.ConditionalRules.GetTagValue(mediaFile, sourceFileIndex, formatType, applyFileNamingRules))
        End If

      Else
        Dim escapeExempt As Boolean = False

        Select Case rule.Field

          Case TagCode.TrackNo
            Dim trackNo As Integer
            ' The track number is formatted with the FormatTrackNo pattern only when it is numeric
            ' and shorter than the pattern. With "00", "5" becomes "05", while "12" and "5/12"
            ' stay as they are.
            If tagValue.Length > 0 AndAlso tagValue.Length < Settings.TaggingSettings.MetaData.FormatTrackNo.Length AndAlso Integer.TryParse(tagValue, trackNo) Then tagValue = trackNo.ToString(Settings.TaggingSettings.MetaData.FormatTrackNo)

          Case TagCode.DiscAndTrackNo
            Dim discNo As String = mediaFile(TagCode.DiscNo)
            Dim parsedDiscNo As Integer
            If discNo.Length > 0 AndAlso discNo.Length < Settings.TaggingSettings.MetaData.FormatDiscNo.Length AndAlso Int32.TryParse(discNo, parsedDiscNo) Then discNo = parsedDiscNo.ToString(Settings.TaggingSettings.MetaData.FormatDiscNo)

            Dim trackNo As String = mediaFile(TagCode.TrackNo)
            Dim parsedTrackNo As Integer
            If trackNo.Length > 0 AndAlso trackNo.Length < Settings.TaggingSettings.MetaData.FormatTrackNo.Length AndAlso Int32.TryParse(trackNo, parsedTrackNo) Then trackNo = parsedTrackNo.ToString(Settings.TaggingSettings.MetaData.FormatTrackNo)

            ' With no disc number, or one equal to the FormatDiscNo text, only the track is shown,
            ' or "#" when the track is empty too. Otherwise disc, separator and track are joined.
            If discNo.Length = 0 OrElse discNo = Settings.TaggingSettings.MetaData.FormatDiscNo Then
              If trackNo.Length = 0 Then
                tagValue = "#"
              Else
                tagValue = trackNo
              End If
            Else
              tagValue = String.Concat(discNo, Settings.TaggingSettings.MetaData.FormatDiscAndTrackNoSeparator, trackNo)
            End If

          Case TagCode.RatingLoveBan
            Select Case mediaFile(TagCode.RatingLoveBan)
              Case "L"
                tagValue = "Loved"
              Case "B"
                tagValue = "Banned"
              Case Else
                tagValue = "Not Loved"
            End Select

          Case TagCode.Rating
            tagValue = If(mediaFile.Rating < 0, "No Rating", StringHelper.GetRating1To5String(mediaFile.Rating))

          ' Rank is 1-based: sourceFileIndex 0 gives "1", and -1 gives an empty value.
          Case TagCode.Rank
            tagValue = If(sourceFileIndex <> -1, (sourceFileIndex + 1).ToString, "")

          Case TagCode.Random
            Dim randomNumber As Integer
            ' Draws a value from 1 to 999999, zero-padded to six digits, so 42 gives "000042".
            SyncLock NamingConvention.randomGenerator
              randomNumber = NamingConvention.randomGenerator.Next(1, 1000000)
            End SyncLock
            tagValue = randomNumber.ToString("000000")

          Case TagCode.Highlight, TagCode.None
            'exempt the value from data escaping
            escapeExempt = True

            ' Text and Highlight elements carry either nothing or a function result, and that
            ' result is exempt from EscapeDataString.
            If rule.ConditionalRules Is Nothing Then
              tagValue = ""
            Else
              tagValue = rule.ConditionalRules.GetTagValue(mediaFile, sourceFileIndex, formatType, applyFileNamingRules)
            End If

          Case Else
            ' For format values of zero or more, an empty or space-only tag value is replaced by
            ' Unknown text: "Unknown " plus the tag description when file naming is on, otherwise
            ' StringHelper's wording.
            If formatType >= 0 Then
              If tagValue.Length = 0 Then
                'unknown textual field
                If applyFileNamingRules Then
                  tagValue = "Unknown " & EnumHelper.GetDescription(rule.Field)
                Else
                  tagValue = StringHelper.GetUnknownText(rule.Field)
                End If
              ElseIf tagValue.Chars(0) = " "c Then
                'unknown textual field
                Dim charPos As Integer = 1
                While charPos < tagValue.Length AndAlso tagValue.Chars(charPos) = " "c
                  charPos += 1
                End While
                If charPos = tagValue.Length Then
                  If applyFileNamingRules Then
                    tagValue = "Unknown " & EnumHelper.GetDescription(rule.Field)
                  Else
                    tagValue = StringHelper.GetUnknownText(rule.Field)
                  End If
                End If
              End If
            End If

        End Select

        ' FormatEscapeData escapes tag values as URI data but template text as a URI string, so a
        ' literal "/" or "?" in the template is kept while the same characters in tag values are
        ' encoded.
        If formatType = NamingFieldFormat.FormatEscapeData AndAlso Not escapeExempt Then
          'escape data characters when applicable
          tagValue = Uri.EscapeDataString(tagValue)
        End If

        formatedValue.Append(tagValue)

      End If

      ' Literal text is appended after the value in every mode, so the separator that follows a
      ' tag is kept even when the value is empty.
      If formatType <> NamingFieldFormat.FormatEscapeData Then

        formatedValue.Append(rule.Text)

      Else
        'escape uri characters for the whole string when applicable
        formatedValue.Append(Uri.EscapeUriString(rule.Text))

      End If

    Next

  End Sub

  ''' <summary>
  ''' Prepares literal text for writing into a template so the parser reads it back as the same
  ''' text. Text without $, brackets, commas, angle brackets, quotes or spaces is returned
  ''' unchanged. Otherwise, if it has no backslash, the whole value is wrapped in quotes with inner
  ''' quotes written as \", so Rock, Pop becomes "Rock, Pop".
  ''' </summary>
  Public Shared Function GetEscapedValue(ByVal value As String) As String

    Dim offset = -1
    Dim wholeValueReplaceable As Boolean = True

    While True

      offset = value.IndexOfAny({"$"c, "("c, ")"c, ","c, "<"c, ">"c, """"c, " "c}, offset + 1)
      If offset = -1 Then Return value

      ' Whole-value quoting is used only without backslashes: a quoted value ending in a
      ' backslash, such as "x y\", would have its closing quote read as escaped by the parser.
      If wholeValueReplaceable AndAlso value.IndexOf("\"c) = -1 Then

        Return """" & value.Replace("""", "\""") & """"
      ElseIf value.Chars(offset) = """"c Then

        ' When a backslash is present, each special character is handled on its own. A quote
        ' becomes \", and offset moves onto the quote so the next search starts after it.
        value = value.Substring(0, offset) & "\""" & value.Substring(offset + 1)
        offset += 1
      Else

        ' Other special characters become a one-character quoted pair, so a\b c becomes a\b" "c.
        ' offset + 2 lands on the closing quote.
        value = value.Substring(0, offset) & """" & value.Chars(offset) & """" & value.Substring(offset + 1)
        offset += 2
      End If
      wholeValueReplaceable = False

    End While
    Return Nothing

  End Function

  ''' <summary>
  ''' Writes display titles, which ParseElements maps back to codes for custom and virtual tags,
  ''' None and Highlight.
  ''' </summary>
  Public NotOverridable Overrides Function ToString() As String
    Return NamingConvention.ToString(Me.Rules, True, False, False)
  End Function

  ''' <summary>
  ''' Replaces everything after the last "." with ".*", or appends ".*" when there is no dot, so
  ''' "&lt;Artist&gt;.mp3" gives "&lt;Artist&gt;.*".
  ''' </summary>
  Public Overloads Function ToString(ByVal wildCard As Boolean) As String

    Dim rulesText = NamingConvention.ToString(Me.Rules, True, False, False)
    Dim index As Integer = rulesText.LastIndexOf("."c)
    Return If(index = -1, rulesText & ".*", rulesText.Substring(0, index) & ".*")

  End Function

  ''' <summary>
  ''' descriptiveTags chooses display titles over code names. quoteFunctionChars passes text through
  ''' GetEscapedValue so it reparses as literal, and quoteBackslash also wraps text that contains a
  ''' backslash in quotes.
  ''' </summary>
  Public Shared Overloads Function ToString(ByVal rules As NamingRule(), ByVal descriptiveTags As Boolean, _
                                            Optional ByVal quoteFunctionChars As Boolean = False, _
                                            Optional ByVal quoteBackslash As Boolean = False) As String

    Dim value As New StringBuilder(256)
    If rules IsNot Nothing Then
      For index As Integer = 0 To rules.Length - 1
        Dim rule = rules(index)
        If rule.Field <> TagCode.None Then
          value.Append("<"c)
          If Not descriptiveTags Then
            value.Append(rule.Field.ToString)
          Else
            value.Append(Fields.GetDisplayTitle(rule.Field))
          End If
          value.Append(">"c)
        ElseIf rule.ConditionalRules IsNot Nothing Then
          value.Append(rule.ConditionalRules.ToString(descriptiveTags))
        End If
        If rule.Text IsNot Nothing Then
          If Not quoteFunctionChars Then value.Append(rule.Text) _
          Else If Not quoteBackslash OrElse Not rule.Text.Contains("\") Then value.Append(GetEscapedValue(rule.Text)) _
          Else value.Append(""""c & GetEscapedValue(rule.Text) & """"c)
        End If
      Next
    End If
    Return value.ToString

  End Function

#End Region

End Class

End Namespace
