' Parses naming templates (literal text mixed with <tag> references, $function(...) calls, quoted
' text and {style} options) into an array of TagValue nodes, and turns those nodes back into text
' for a media file. ParseTemplate first swaps display tag names for internal ones. ParseTokens
' then walks the string recursively, building QueryNode trees for function arguments and returning
' -1 or the index where parsing failed. Format renders the nodes for a MediaFile in a chosen
' FormatMode, reusing a per-thread StringBuilder, while SplitTagValues works the other way and
' fills tags from a file path. Shared helpers walk the node tree to list, clear or test tags, and
' BuildString and EscapeValue rebuild template text.
Imports System.Text
Imports System.Text.RegularExpressions

Friend Class NamingTemplate

    ''' <summary>
    ''' Each node holds at most one tag or function (Details), an optional style, and the literal
    ''' text that followed it in the template. For example, "&lt;Artist&gt; - &lt;Title&gt;" gives
    ''' an Artist node with Value " - " and a Title node with no text after it. Format,
    ''' SplitTagValues and HasEmptyTags all rely on nodes staying in template order.
    ''' </summary>
    Public Nodes() As TagValue

#Region "Token Parsing: shared constants objects"
    ''' <summary>
    ''' Shared by every thread, so Format takes a SyncLock on it before calling Next; System.Random
    ''' is not thread-safe.
    ''' </summary>
    Private Shared ReadOnly RandomGenerator As New Random
    ''' <summary>
    ''' Filled once by the shared constructor; only tags in this array have their display names and
    ''' enum names swapped by TranslateTagNames.
    ''' </summary>
    Private Shared ReadOnly TranslatableTags() As MusicBee.Media.TagCode
    ''' <summary>
    ''' Set by SetRegex when a pattern fails to compile and reset at the start of every
    ''' ParseTemplate call; Validate reads it so that a regex error is reported with its exception
    ''' message instead of a text position.
    ''' </summary>
    Private Shared _regexError As String
    ''' <summary>
    ''' Reused by Format so that each call on a thread clears and refills one builder instead of
    ''' allocating a new one; a ThreadStatic field starts as Nothing on each new thread, so Format
    ''' creates it lazily.
    ''' </summary>
    <ThreadStatic> Protected Shared SharedBuilder As StringBuilder
    ''' <summary>
    ''' An empty terminator set marks the top-level parse: ParseTokens then runs to the end of the
    ''' string and succeeds there.
    ''' </summary>
    Private Shared ReadOnly NoTerminators() As Char = {}
    Private Shared ReadOnly CommaTerminator() As Char = {","c}
    ''' <summary>
    ''' Used by $count so that it can take one or two arguments; the parser then tells from the
    ''' consumed character which of the two ended the list.
    ''' </summary>
    Private Shared ReadOnly CommaOrCloseTerminators() As Char = {","c, ")"c}
    Private Shared ReadOnly CloseTerminator() As Char = {")"c}
    ''' <summary>
    ''' After &lt; or $, whichever of these characters comes first decides whether a function name
    ''' or a tag name was read.
    ''' </summary>
    Private Shared ReadOnly FunctionOrTagEnd() As Char = {"("c, ">"c}
    Private Shared ReadOnly ParameterTerminators() As Char = {","c, ")"c}
    ''' <summary>
    ''' Ends the left side of a condition; ParseCondition then steps back one character to see which
    ''' operator or separator was consumed.
    ''' </summary>
    Private Shared ReadOnly ComparisonTerminators() As Char = {"<"c, "!"c, "="c, ">"c, ","c, ")"c}
    ''' <summary>
    ''' Characters that would otherwise be read as template syntax; EscapeValue quotes a value when
    ''' it contains any of them.
    ''' </summary>
    Private Shared ReadOnly CharsRequiringQuotes() As Char = {"$"c, "("c, ")"c, ","c, "<"c, ">"c, """"c, " "c}
    ''' <summary>
    ''' Characters that interrupt literal text: a backslash ends a path segment, and the others
    ''' begin a tag, a function or a style option.
    ''' </summary>
    Private Shared ReadOnly TokenStartChars() As Char = {"\"c, "<"c, "$"c, "{"c}
#End Region

    ''' <summary>
    ''' Builds the translatable tag list once, in this order: the tags from CustomTags.gkw without
    ''' Custom16, then the tags from TagRegistry.gkc, then ArtistPeople and ComposerPeople.
    ''' </summary>
    Shared Sub New()
        Dim tags As New List(Of MusicBee.Media.TagCode)
        tags.AddRange(TagReader.MediaCatalog.CustomTags.gkw)
        tags.Remove(MusicBee.Media.TagCode.Custom16)
        tags.AddRange(TagReader.MediaCatalog.TagRegistry.gkc)
        tags.Add(MusicBee.Media.TagCode.ArtistPeople)
        tags.Add(MusicBee.Media.TagCode.ComposerPeople)
        TranslatableTags = tags.ToArray
    End Sub

    Public Sub New()
        Nodes = {}
    End Sub
    Public Sub New(tokens() As TagValue)
        Nodes = tokens
    End Sub
    Public Sub New(tagCode As MusicBee.Media.TagCode)
        Nodes = {New TagValue(tagCode)}
    End Sub

    Public Sub SetNodes(value() As TagValue)
        Nodes = value
    End Sub

    ''' <summary>
    ''' The copy gets a new array, and each element is produced by TagValue.Copy, so assigning into
    ''' the copy's array does not touch this instance. With no nodes the upper bound is -1, which
    ''' gives an empty array.
    ''' </summary>
    Public Function Clone() As NamingTemplate
        Dim newMe As New NamingTemplate
        newMe.Nodes = New TagValue(Nodes.Length - 1) {}
        For i As Integer = 0 To Nodes.Length - 1
            newMe.Nodes(i) = Nodes(i).Copy()
        Next
        Return newMe
    End Function

    ''' <summary>
    ''' Trims the template before parsing; ParseNodes and ParseSingle parse the text exactly as
    ''' given.
    ''' </summary>
    Public Sub Parse(template As String)
        Nodes = ParseNodes(template.Trim)
    End Sub
    ''' <summary>
    ''' Returns the function tree of a template made of exactly one token. Any other token count
    ''' gives Nothing, and so does a single plain tag or text token, because its Details is Nothing.
    ''' </summary>
    Public Shared Function ParseSingle(template As String) As QueryNode
        Dim parsed As TagValue() = ParseNodes(template)
        If parsed.Length <> 1 Then Return Nothing
        Return parsed(0).Details
    End Function
    Public Shared Function ParseNodes(template As String) As TagValue()
        Dim tokens As New List(Of TagValue)
        ' A parse failure does not throw. The result is one text node carrying the message and the
        ' original template, so formatting it simply displays that message.
        If ParseTemplate(template, tokens) IsNot Nothing Then Return {New TagValue(MusicBee.Media.TagCode.None, "Invalid naming template -- " & template)}
        Return tokens.ToArray
    End Function

    ''' <summary>
    ''' Collects distinct tag codes from every node and from the six argument arrays of nested
    ''' functions. The HashSet removes duplicates, so the array follows the set's enumeration order
    ''' rather than template order.
    ''' </summary>
    Public Function GetTagCodes() As MusicBee.Media.TagCode()
        Dim tags As New HashSet(Of MusicBee.Media.TagCode)(17)
        GetTagCodes(Nodes, tags)
        Dim result As MusicBee.Media.TagCode() = New MusicBee.Media.TagCode(tags.Count - 1) {}
        tags.CopyTo(result)
        Return result
    End Function
    Private Shared Sub GetTagCodes(tokens As TagValue(), tags As HashSet(Of MusicBee.Media.TagCode))
        For i As Integer = 0 To tokens.Length - 1
            Dim node As TagValue = tokens(i)
            ' TagCode.None marks text and function nodes, so it is never reported as a used tag.
            If node.Tag <> MusicBee.Media.TagCode.None Then tags.Add(node.Tag)
            If node.Details IsNot Nothing Then
                Dim p As QueryNode = node.Details
                If p.LeftOperand IsNot Nothing Then GetTagCodes(p.LeftOperand, tags)
                If p.Target IsNot Nothing Then GetTagCodes(p.Target, tags)
                If p.FalseArgs IsNot Nothing Then GetTagCodes(p.FalseArgs, tags)
                If p.TrueArgs IsNot Nothing Then GetTagCodes(p.TrueArgs, tags)
                If p.SecondArgs IsNot Nothing Then GetTagCodes(p.SecondArgs, tags)
                If p.ReplaceArgs IsNot Nothing Then GetTagCodes(p.ReplaceArgs, tags)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns True when no node in the tree refers to tag. Otherwise it returns False and, as a
    ''' side effect, sets every matching node's Tag to None in the given array. Validate uses this
    ''' to reject a template that refers to the very field it computes.
    ''' </summary>
    Public Shared Function ClearSelfReferences(query As TagValue(), tag As MusicBee.Media.TagCode) As Boolean
        Dim allInstancesUsed As Boolean = True
        ClearSelfReferences(query, tag, allInstancesUsed)
        Return allInstancesUsed
    End Function
    Private Shared Sub ClearSelfReferences(query As TagValue(), tag As MusicBee.Media.TagCode, ByRef allInstancesUsed As Boolean)
        ' Argument arrays that a function does not use are Nothing, so the walk simply stops
        ' there.
        If query Is Nothing Then Exit Sub
        For i As Integer = 0 To query.Length - 1
            If query(i).Tag = tag Then
                allInstancesUsed = False
                query(i).Tag = MusicBee.Media.TagCode.None
            End If
            Dim p As QueryNode = query(i).Details
            If p IsNot Nothing Then
                ClearSelfReferences(p.LeftOperand, tag, allInstancesUsed)
                ClearSelfReferences(p.Target, tag, allInstancesUsed)
                ClearSelfReferences(p.FalseArgs, tag, allInstancesUsed)
                ClearSelfReferences(p.TrueArgs, tag, allInstancesUsed)
                ClearSelfReferences(p.SecondArgs, tag, allInstancesUsed)
                ClearSelfReferences(p.ReplaceArgs, tag, allInstancesUsed)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing when the template is acceptable and a message starting with FAIL otherwise.
    ''' A syntax error reports the rest of the template from the failing position. That text is
    ''' translated back to display names, because ParseTemplate switched to internal names before
    ''' parsing and the positions refer to the switched text. A failed regex takes priority and
    ''' reports the Regex exception message. When a real tag is given, the tokens are also checked
    ''' for references to that same tag.
    ''' </summary>
    Public Shared Function Validate(template As String, tag As MusicBee.Media.TagCode) As String
        Dim tokens As New List(Of TagValue), errorMessage As String = ParseTemplate(template, tokens)
        If errorMessage IsNot Nothing Then
            If _regexError IsNot Nothing Then Return "FAIL invalid regex: " & _regexError
            errorMessage = TranslateTagNames(errorMessage, False)
            Return "FAIL @ " & errorMessage
        ElseIf tag = MusicBee.Media.TagCode.None Then
            Return Nothing
        ElseIf ClearSelfReferences(tokens.ToArray, tag) Then
            Return Nothing
        Else
            Return "FAIL: self-referring fields"
        End If
    End Function

    ''' <summary>
    ''' Switches tag references between &lt;display name&gt; and &lt;enum name&gt;, in the direction
    ''' chosen by toInternalNames, matching case-insensitively.
    ''' </summary>
    Private Shared Function TranslateTagNames(template As String, toInternalNames As Boolean) As String
        Dim findText, replaceText As String
        For i As Integer = 0 To TranslatableTags.Length - 1
            Dim tag As MusicBee.Media.TagCode = TranslatableTags(i)
            Dim displayName As String = "<" & TagCache.GetTagName(tag) & ">"
            Dim internalName As String = "<" & tag.ToString() & ">"
            If toInternalNames Then
                findText = displayName
                replaceText = internalName
            Else
                findText = internalName
                replaceText = displayName
            End If
            ' Pairs that differ only by case are skipped; otherwise the loop below would keep
            ' finding its own replacement and never end.
            If String.Compare(findText, replaceText, StringComparison.OrdinalIgnoreCase) <> 0 Then
                Do
                    ' IndexOf finds a match in any case. Replace then substitutes every occurrence
                    ' spelled exactly like that match, since String.Replace compares ordinally.
                    ' The loop repeats for other spellings, so <album artist> and <ALBUM ARTIST>
                    ' in one template take two passes.
                    Dim foundPos As Integer = template.IndexOf(findText, StringComparison.OrdinalIgnoreCase)
                    If foundPos = -1 Then Exit Do
                    template = template.Replace(template.Substring(foundPos, findText.Length), replaceText)
                Loop
            End If
        Next
        Return template
    End Function

    ''' <summary>
    ''' Gathers a TagPair for every $min, $max, $sum and $count call anywhere in the trees hanging
    ''' off these tokens; the top-level tokens' own tags are not added.
    ''' </summary>
    Public Shared Sub CollectReferences(tokens As TagValue(), references As List(Of TagPair))
        If tokens Is Nothing Then Exit Sub
        For i As Integer = 0 To tokens.Length - 1
            CollectReferences(tokens(i).Details, references)
        Next
    End Sub
    Private Shared Sub CollectReferences(query As QueryNode, references As List(Of TagPair))
        If query Is Nothing Then Exit Sub
        Select Case query.Kind
            ' The second condition of $and/$or is stored in Payload as a QueryNode, so it has to
            ' be visited explicitly.
            Case FunctionKind.LogicalAnd, FunctionKind.LogicalOr
                CollectReferences(DirectCast(query.Payload, QueryNode), references)
            Case FunctionKind.NumericMin, FunctionKind.NumericMax, FunctionKind.NumericSum, FunctionKind.NumericCount
                ' These functions keep their two tag codes in Payload and Auxiliary, as set by
                ' ParseTokens; $count with a single argument has None in Payload.
                references.Add(New TagPair(query.Kind, DirectCast(query.Payload, MusicBee.Media.TagCode), DirectCast(query.Auxiliary, MusicBee.Media.TagCode)))
        End Select
        CollectReferences(query.LeftOperand, references)
        CollectReferences(query.Target, references)
        CollectReferences(query.FalseArgs, references)
        CollectReferences(query.TrueArgs, references)
        CollectReferences(query.SecondArgs, references)
        CollectReferences(query.ReplaceArgs, references)
        ' User functions keep each argument as its own token array. For a registered function,
        ' slots for omitted arguments are Nothing, and the Nothing check in the token overload
        ' handles them.
        Dim argumentLists As TagValue()() = query.ArgumentLists
        If argumentLists IsNot Nothing Then
            For i As Integer = 0 To argumentLists.Length - 1
                CollectReferences(argumentLists(i), references)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing on success. On failure it returns the tail of the translated template
    ''' starting at the failing position; Validate turns this into a message, while ParseNodes only
    ''' tests it for Nothing.
    ''' </summary>
    Private Shared Function ParseTemplate(template As String, tokens As List(Of TagValue)) As String
        _regexError = Nothing : template = TranslateTagNames(template, True)
        ' The empty terminator set makes the top-level ParseTokens run to the end of the string.
        Dim parseStartIndex As Integer = 0, errorIndex As Integer = ParseTokens(template, parseStartIndex, True, False, NoTerminators, tokens)
        If errorIndex <> -1 Then Return template.Substring(errorIndex)
        Return Nothing
    End Function
    ''' <summary>
    ''' Reads tokens from pos until one of terminators is met and appends them to tokens. On success
    ''' it leaves pos just past the consumed terminator and returns -1. Invalid text returns the
    ''' index where this call started, and errors from nested calls pass their deeper index up
    ''' unchanged. When terminators are given, reaching the end of the string is an error.
    ''' mustReachEnd decides whether an empty argument is accepted, and quickMode trims trailing
    ''' white space from literal text. Function arguments are parsed by calling this method again
    ''' with narrower terminators.
    ''' </summary>
    Private Shared Function ParseTokens(template As String, ByRef pos As Integer, mustReachEnd As Boolean, quickMode As Boolean, terminators() As Char, tokens As List(Of TagValue)) As Integer
        Dim userFunction As ReflectedCall = Nothing, userFunctionName As String = Nothing
        Dim parseStartIndex As Integer = pos, isFirstChar As Boolean = True, errorIndex As Integer
        ' Literal text stops at any token start, at any terminator of this call or at a quote. The
        ' quote is on the list so that a comma inside a quoted block does not end an argument.
        Dim stopCharList As New List(Of Char)(TokenStartChars)
        stopCharList.AddRange(terminators)
        stopCharList.Add(""""c)
        Dim stopChars As Char() = stopCharList.ToArray
        While pos < template.Length
            ' The terminator test is skipped for the very first character unless mustReachEnd is
            ' set. An argument that is empty still fails at the end of the call, because no tokens
            ' were produced.
            If (mustReachEnd OrElse Not isFirstChar) AndAlso Array.IndexOf(terminators, template(pos)) <> -1 Then Exit While
            isFirstChar = False
            '-------------------------------------
            ' Token begin: a < ? > or $ ( ?... ) (function token)
            Dim node As New TagValue(MusicBee.Media.TagCode.None), optionEnd As Integer = -1
            Dim tokenChar As Char = template(pos)
            If tokenChar = "<"c OrElse tokenChar = "$"c Then
                pos += 1
                ' A < or $ with no ( or > after it can never be completed, so the whole token
                ' fails.
                Dim nameBegin As Integer = pos, nameEnd As Integer = template.IndexOfAny(FunctionOrTagEnd, nameBegin)
                If nameEnd = -1 Then Return parseStartIndex
                pos = nameEnd
                If template(pos) = "("c Then
                    '-------------------------------------
                    ' function tag
                    ' find out what function this is
                    Dim functionText As String = template.Substring(nameBegin, pos - nameBegin), kind As FunctionKind
                    ' Function names are matched case-insensitively; any name not listed falls
                    ' through to a user function.
                    If String.Compare(functionText, "isnull", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.IfIsNull
                    ElseIf String.Compare(functionText, "if", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.IfValue
                    ElseIf String.Compare(functionText, "trim", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.Trim
                    ElseIf String.Compare(functionText, "upper", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.ToUpper
                    ElseIf String.Compare(functionText, "lower", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.ToLower
                    ElseIf String.Compare(functionText, "romannumerals", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.RomanNumerals
                    ElseIf String.Compare(functionText, "pad", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.PadNumber
                    ElseIf String.Compare(functionText, "group", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.NumericGroup
                    ElseIf String.Compare(functionText, "sort", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.MakeSortName
                    ElseIf String.Compare(functionText, "removesortwords", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.RemoveSortWords
                    ElseIf String.Compare(functionText, "first", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.FirstElement
                    ElseIf String.Compare(functionText, "left", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.StringLeft
                    ElseIf String.Compare(functionText, "cutleft", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.StringLeftCut
                    ElseIf String.Compare(functionText, "mid", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.StringMid
                    ElseIf String.Compare(functionText, "right", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.StringRight
                    ElseIf String.Compare(functionText, "cutright", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.StringRightCut
                    ElseIf String.Compare(functionText, "len", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.StringLen
                    ElseIf String.Compare(functionText, "ismatch", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.IsMatch
                    ElseIf String.Compare(functionText, "rxmatch", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.RegexIsMatch
                    ElseIf String.Compare(functionText, "contains", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.ListContains
                    ElseIf String.Compare(functionText, "replace", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.ReplaceWord
                    ElseIf String.Compare(functionText, "rxreplace", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.RegexReplace
                    ElseIf String.Compare(functionText, "split", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.Split
                    ElseIf String.Compare(functionText, "rxsplit", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.RegexSplit
                    ElseIf String.Compare(functionText, "rsplit", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.SplitReverse
                    ElseIf String.Compare(functionText, "date", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.ParseDate
                    ElseIf String.Compare(functionText, "and", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.LogicalAnd
                    ElseIf String.Compare(functionText, "or", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.LogicalOr
                    ElseIf String.Compare(functionText, "not", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.LogicalNot
                    ElseIf String.Compare(functionText, "sum", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.NumericSum
                    ElseIf String.Compare(functionText, "min", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.NumericMin
                    ElseIf String.Compare(functionText, "max", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.NumericMax
                    ElseIf String.Compare(functionText, "count", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.NumericCount
                    ElseIf String.Compare(functionText, "add", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.NumericAdd
                    ElseIf String.Compare(functionText, "sub", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.NumericSub
                    ElseIf String.Compare(functionText, "mul", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.NumericMul
                    ElseIf String.Compare(functionText, "div", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.NumericDiv
                    ElseIf String.Compare(functionText, "abs", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.NumericAbs
                    ElseIf String.Compare(functionText, "mod", StringComparison.OrdinalIgnoreCase) = 0 Then
                        kind = FunctionKind.NumericMod
                    Else
                        ' Unknown names are looked up in PluginManager._pluginsByName. When a name
                        ' is absent, userFunction stays Nothing and the call is still parsed,
                        ' keeping its name and arguments.
                        kind = FunctionKind.UserFunction
                        userFunctionName = functionText
                        If Not PluginManager._pluginsByName.TryGetValue(userFunctionName, userFunction) Then userFunction = Nothing
                    End If
                    ' Steps past ( and any white space, so every argument parser starts at the
                    ' first significant character.
                    pos += 1
                    SkipWhiteSpace(template, pos)
                    Dim functionNode As New QueryNode With {.Kind = kind}
                    node.Details = functionNode

                    Select Case kind
                        ' $isnull(x,a,b) tests x for being empty, while $if(cond,a,b) parses a
                        ' full comparison; both then read the two branches the same way. For
                        ' $if(<Genre>=Rock,R,X), ParseCondition consumes <Genre>=Rock and the
                        ' comma, TrueArgs gets R and FalseArgs gets X.
                        Case FunctionKind.IfValue, FunctionKind.IfIsNull
                            '-------------------------------------
                            ' parse 1st param
                            Dim conditionNodes As New List(Of TagValue)
                            If kind = FunctionKind.IfIsNull Then
                                errorIndex = ParseTokens(template, pos, False, True, CommaTerminator, conditionNodes)
                                If errorIndex <> -1 Then Return errorIndex
                                If conditionNodes.Count = 0 Then Return parseStartIndex
                                functionNode.LeftOperand = conditionNodes.ToArray
                                functionNode.Comparison = MusicBee.Media.QueryComparisonType.IsNull
                                functionNode.Target = Nothing
                            Else
                                errorIndex = ParseCondition(template, pos, functionNode, ","c)
                                If errorIndex <> -1 Then Return errorIndex
                            End If

                            '-------------------------------------
                            ' parse 2nd param
                            Dim trueNodes As New List(Of TagValue)
                            ' mustReachEnd is True for both branches, so $if(<Genre>=Rock,,X) is
                            ' valid and gives an empty TrueArgs.
                            errorIndex = ParseTokens(template, pos, True, False, CommaTerminator, trueNodes)
                            If errorIndex <> -1 Then Return errorIndex
                            functionNode.TrueArgs = trueNodes.ToArray

                            '-------------------------------------
                            ' parse 3rd param
                            Dim falseNodes As New List(Of TagValue)
                            errorIndex = ParseTokens(template, pos, True, False, CloseTerminator, falseNodes)
                            If errorIndex <> -1 Then Return errorIndex
                            functionNode.FalseArgs = falseNodes.ToArray

                            ' a function opened with < must be closed with >
                            If tokenChar = "<"c Then
                                ' When the call was opened with <, the closing > must follow the )
                                ' directly, or the whole function fails.
                                If pos >= template.Length OrElse template(pos) <> ">"c Then Return parseStartIndex
                                pos += 1
                            End If

                        ' The first condition is bound to functionNode itself, and the second is
                        ' kept in Payload as its own QueryNode; ContainsTag and CollectReferences
                        ' follow Payload for these two kinds.
                        Case FunctionKind.LogicalAnd, FunctionKind.LogicalOr
                            ' compare arguments
                            errorIndex = ParseCondition(template, pos, functionNode, ","c)
                            If errorIndex <> -1 Then Return errorIndex
                            Dim secondCondition As New QueryNode
                            errorIndex = ParseCondition(template, pos, secondCondition, ")"c)
                            If errorIndex <> -1 Then Return errorIndex
                            functionNode.Payload = secondCondition

                        Case FunctionKind.LogicalNot
                            errorIndex = ParseCondition(template, pos, functionNode, ")"c)
                            If errorIndex <> -1 Then Return errorIndex

                        ' Two-argument functions take a non-empty source, then a second argument
                        ' that must be exactly one token; what that token means depends on the
                        ' kind.
                        Case FunctionKind.StringLeft, FunctionKind.PadNumber, FunctionKind.StringMid, FunctionKind.NumericGroup, FunctionKind.StringRight, FunctionKind.ParseDate, FunctionKind.ListContains, FunctionKind.IsMatch, FunctionKind.RegexIsMatch, FunctionKind.StringLeftCut, FunctionKind.StringRightCut
                            ' parse first param
                            Dim sourceNodes As New List(Of TagValue)
                            errorIndex = ParseTokens(template, pos, False, True, CommaTerminator, sourceNodes)
                            If errorIndex <> -1 Then Return errorIndex
                            If sourceNodes.Count = 0 Then Return parseStartIndex
                            functionNode.SetTarget(sourceNodes.ToArray)

                            ' parse second param
                            Dim parameterNodes As New List(Of TagValue)
                            errorIndex = ParseTokens(template, pos, False, True, CloseTerminator, parameterNodes)
                            If errorIndex <> -1 Then Return errorIndex
                            If parameterNodes.Count <> 1 Then Return parseStartIndex ' second parameter must be a single token

                            Select Case kind
                                Case FunctionKind.IsMatch, FunctionKind.RegexIsMatch
                                    ' Regex functions compile their single pattern token here, so
                                    ' an invalid pattern is caught at parse time.
                                    If Not SetRegex(functionNode, parameterNodes.ToArray) Then Return parseStartIndex
                                Case FunctionKind.ListContains
                                    functionNode.SecondArgs = parameterNodes.ToArray
                                Case FunctionKind.ParseDate
                                    ' The date format comes from the token's literal text, so it
                                    ' cannot be a tag or a function.
                                    Dim dateFormat As String = parameterNodes(0).Value.Trim
                                    If String.IsNullOrEmpty(dateFormat) Then Return parseStartIndex
                                    functionNode.Payload = dateFormat
                                Case Else
                                    ' A function given as the second argument is kept for later
                                    ' evaluation; otherwise the literal must be a non-negative
                                    ' integer. $left(<Title>,3) stores 3 in Payload.
                                    ' $left(<Title>,<Year>) fails, because the Year token has no
                                    ' text of its own. $mid with 0 is rejected.
                                    If parameterNodes(0).Details IsNot Nothing Then
                                        functionNode.SecondArgs = parameterNodes.ToArray
                                    Else
                                        Dim number As Integer
                                        If Not Integer.TryParse(parameterNodes(0).Value, number) OrElse number < 0 Then Return parseStartIndex
                                        If kind = FunctionKind.StringMid AndAlso number = 0 Then Return parseStartIndex
                                        functionNode.Payload = number
                                    End If
                            End Select
                            ' The > after a call written as <left(...)> is consumed when present
                            ' but is not required, unlike for $if.
                            If tokenChar = "<"c AndAlso pos < template.Length AndAlso template(pos) = ">"c Then pos += 1

                        ' For $split(<Artist>,;,1), Target gets <Artist>, Payload gets ; and
                        ' Auxiliary gets the token 1. In quick mode the end of the separator text
                        ' is trimmed, so a space separator must be quoted: a chunk that opens with
                        ' a quote turns quickMode off, and RemoveEscapes then strips the quotes,
                        ' leaving one space.
                        Case FunctionKind.Split, FunctionKind.SplitReverse, FunctionKind.RegexSplit
                            ' parse 1st param
                            Dim sourceNodes As New List(Of TagValue)
                            errorIndex = ParseTokens(template, pos, False, True, CommaTerminator, sourceNodes)
                            If errorIndex <> -1 Then Return errorIndex
                            If sourceNodes.Count = 0 Then Return parseStartIndex
                            functionNode.SetTarget(sourceNodes.ToArray)

                            ' parse 2nd param: the separator
                            Dim separatorNodes As New List(Of TagValue)
                            errorIndex = ParseTokens(template, pos, False, True, CommaTerminator, separatorNodes)
                            If errorIndex <> -1 Then Return errorIndex
                            If separatorNodes.Count <> 1 Then Return parseStartIndex
                            If kind = FunctionKind.RegexSplit Then
                                If Not SetRegex(functionNode, separatorNodes.ToArray) Then Return parseStartIndex
                            Else
                                functionNode.Payload = separatorNodes(0).Value
                            End If

                            ' parse 3rd param: the element to take
                            Dim resultNodes As New List(Of TagValue)
                            errorIndex = ParseTokens(template, pos, False, True, CloseTerminator, resultNodes)
                            If errorIndex <> -1 Then Return errorIndex
                            ' The third argument is stored as a token array, so the element to
                            ' take may itself be a tag or a function.
                            functionNode.Auxiliary = resultNodes.ToArray

                        Case FunctionKind.ReplaceWord, FunctionKind.RegexReplace
                            ' parse string to search in
                            Dim sourceNodes As New List(Of TagValue)
                            errorIndex = ParseTokens(template, pos, False, True, CommaTerminator, sourceNodes)
                            If errorIndex <> -1 Then Return errorIndex
                            If sourceNodes.Count = 0 Then Return parseStartIndex
                            functionNode.SetTarget(sourceNodes.ToArray)

                            ' parse search pattern
                            Dim patternNodes As New List(Of TagValue)
                            errorIndex = ParseTokens(template, pos, False, True, CommaTerminator, patternNodes)
                            If errorIndex <> -1 Then Return errorIndex
                            If patternNodes.Count = 0 Then Return parseStartIndex
                            If kind = FunctionKind.RegexReplace Then
                                If Not SetRegex(functionNode, patternNodes.ToArray) Then Return parseStartIndex
                            Else
                                functionNode.SecondArgs = patternNodes.ToArray
                            End If

                            ' parse replacement
                            Dim replacementNodes As New List(Of TagValue)
                            ' The replacement is parsed with mustReachEnd True, so an empty
                            ' replacement such as $replace(<Title>,feat.,) is accepted and gives
                            ' an empty ReplaceArgs.
                            errorIndex = ParseTokens(template, pos, True, True, CloseTerminator, replacementNodes)
                            If errorIndex <> -1 Then Return errorIndex
                            functionNode.ReplaceArgs = replacementNodes.ToArray

                        Case FunctionKind.MakeSortName, FunctionKind.FirstElement, FunctionKind.Trim, FunctionKind.StringLen, FunctionKind.ToUpper, FunctionKind.ToLower, FunctionKind.RomanNumerals, FunctionKind.RemoveSortWords, FunctionKind.NumericAbs
                            ' parse single param
                            Dim parameterNodes As New List(Of TagValue)
                            errorIndex = ParseTokens(template, pos, False, True, CloseTerminator, parameterNodes)
                            If errorIndex <> -1 Then Return errorIndex
                            If parameterNodes.Count = 0 Then Return parseStartIndex
                            functionNode.SetTarget(parameterNodes.ToArray)

                        ' Each argument must be a single token, and only its Tag is kept, so a
                        ' literal argument stores TagCode.None. These two tags are what
                        ' CollectReferences and ContainsTag later read from Payload and Auxiliary.
                        Case FunctionKind.NumericMin, FunctionKind.NumericMax, FunctionKind.NumericSum
                            Dim operand1Nodes As New List(Of TagValue)
                            errorIndex = ParseTokens(template, pos, False, True, CommaTerminator, operand1Nodes)
                            If errorIndex <> -1 Then Return errorIndex
                            If operand1Nodes.Count <> 1 Then Return parseStartIndex ' first parameter must be a single token
                            functionNode.Payload = operand1Nodes(0).Tag

                            Dim operand2Nodes As New List(Of TagValue)
                            errorIndex = ParseTokens(template, pos, False, True, CloseTerminator, operand2Nodes)
                            If errorIndex <> -1 Then Return errorIndex
                            If operand2Nodes.Count <> 1 Then Return parseStartIndex ' second parameter must be a single token
                            functionNode.Auxiliary = operand2Nodes(0).Tag

                        ' Arithmetic operands are full token lists, so each operand may be a tag,
                        ' a function or literal text.
                        Case FunctionKind.NumericAdd, FunctionKind.NumericSub, FunctionKind.NumericMul, FunctionKind.NumericDiv, FunctionKind.NumericMod
                            Dim operand1Nodes As New List(Of TagValue)
                            errorIndex = ParseTokens(template, pos, False, True, CommaTerminator, operand1Nodes)
                            If errorIndex <> -1 Then Return errorIndex
                            If operand1Nodes.Count = 0 Then Return parseStartIndex
                            functionNode.SetTarget(operand1Nodes.ToArray)

                            Dim operand2Nodes As New List(Of TagValue)
                            errorIndex = ParseTokens(template, pos, False, True, CloseTerminator, operand2Nodes)
                            If errorIndex <> -1 Then Return errorIndex
                            If operand2Nodes.Count = 0 Then Return parseStartIndex
                            functionNode.SecondArgs = operand2Nodes.ToArray

                        ' $count takes one or two tags, and the character before pos is the
                        ' terminator just consumed. A ) means a single argument, which goes into
                        ' Auxiliary with None in Payload. A comma means a second tag follows.
                        Case FunctionKind.NumericCount
                            Dim countNodes As New List(Of TagValue)
                            errorIndex = ParseTokens(template, pos, False, True, CommaOrCloseTerminators, countNodes)
                            If errorIndex <> -1 Then Return errorIndex
                            If countNodes.Count <> 1 Then Return parseStartIndex
                            If template(pos - 1) = ")"c Then
                                ' one tag only
                                functionNode.Payload = MusicBee.Media.TagCode.None
                                functionNode.Auxiliary = countNodes(0).Tag
                            Else
                                functionNode.Payload = countNodes(0).Tag
                                Dim count2Nodes As New List(Of TagValue)
                                errorIndex = ParseTokens(template, pos, False, True, CloseTerminator, count2Nodes)
                                If errorIndex <> -1 Then Return errorIndex
                                If count2Nodes.Count <> 1 Then Return parseStartIndex
                                functionNode.Auxiliary = count2Nodes(0).Tag
                            End If

                        Case FunctionKind.UserFunction
                            functionNode.Payload = userFunction
                            ' For an unknown function, every argument up to the ) is kept as its
                            ' own token array, however many there are, alongside the name in
                            ' FunctionName.
                            If userFunction Is Nothing Then
                                ' store unknown function name and its parameters
                                functionNode.FunctionName = userFunctionName
                                Dim parameters As New List(Of TagValue())
                                ' A $name( at the very end of the template has nothing to close
                                ' it, so it fails.
                                If pos >= template.Length Then Return parseStartIndex
                                ' no parameters: just eat the closing bracket
                                If template(pos) = ")"c Then
                                    pos += 1
                                Else
                                    ' ParseTokens leaves pos just after the comma or ), so the
                                    ' loop ends once the consumed character is ).
                                    Do
                                        Dim parameterNodes As New List(Of TagValue)
                                        errorIndex = ParseTokens(template, pos, False, True, ParameterTerminators, parameterNodes)
                                        If errorIndex <> -1 Then Return errorIndex
                                        parameters.Add(parameterNodes.ToArray)
                                    Loop While template(pos - 1) <> ")"c
                                End If
                                functionNode.ArgumentLists = parameters.ToArray
                            Else
                                ' known function: check param count
                                Dim parameterCount As Integer = userFunction._arguments.Length
                                ' A registered function accepts up to as many arguments as it has
                                ' _arguments entries; slots for omitted trailing arguments stay
                                ' Nothing.
                                functionNode.ArgumentLists = New TagValue(parameterCount - 1)() {}
                                If parameterCount = 0 Then
                                    ' With no declared arguments the next character must be ); the
                                    ' length test keeps template(pos - 1) inside the string.
                                    pos += 1
                                    If pos > template.Length OrElse template(pos - 1) <> ")"c Then Return parseStartIndex
                                Else
                                    ' A function declared with three arguments accepts $f(a,b),
                                    ' which exits the loop early after b. It rejects $f(a,b,c,d),
                                    ' because its third argument ends with a comma.
                                    For i As Integer = 0 To parameterCount - 1
                                        Dim parameterNodes As New List(Of TagValue)
                                        errorIndex = ParseTokens(template, pos, False, True, ParameterTerminators, parameterNodes)
                                        If errorIndex <> -1 Then Return errorIndex
                                        ' the last parameter must close the function
                                        If i = parameterCount - 1 AndAlso template(pos - 1) <> ")"c Then Return parseStartIndex
                                        functionNode.ArgumentLists(i) = parameterNodes.ToArray
                                        If template(pos - 1) = ")"c Then Exit For
                                    Next
                                End If
                            End If
                    End Select
                ElseIf tokenChar = "$"c Then
                    ' A $ name ended by > instead of ( is not valid syntax.
                    Return parseStartIndex
                ElseIf Not TryParseTagName(template, nameBegin, pos, node.Tag) Then
                    '-------------------------------------
                    ' Regular: <field>
                    Return parseStartIndex
                Else
                    ' pos is on the closing >; stepping past it makes the literal text after the
                    ' tag start here.
                    pos += 1
                End If

                '-------------------------------------
                ' field option token {begin:opt}
            ElseIf tokenChar = "{"c Then
                ' Only {color:, {font:, {contrast: and {tab: options become style nodes; any other
                ' brace, or one without a closing }, is read as literal text. Setting optionEnd
                ' one past the { makes the text scan start after it, because { is itself a stop
                ' character.
                Dim closeBracePos As Integer = template.IndexOf("}"c, pos + 1)
                If closeBracePos = -1 Then
                    optionEnd = pos + 1
                Else
                    Dim optionText As String = template.Substring(pos, closeBracePos - pos + 1)
                    If Not optionText.StartsWith("{color:", StringComparison.OrdinalIgnoreCase) AndAlso Not optionText.StartsWith("{font:", StringComparison.OrdinalIgnoreCase) AndAlso Not optionText.StartsWith("{contrast:", StringComparison.OrdinalIgnoreCase) AndAlso Not optionText.StartsWith("{tab:", StringComparison.OrdinalIgnoreCase) Then
                        optionEnd = pos + 1
                    Else
                        Dim style As StyleTag = StyleTag.Parse(optionText)
                        If style Is Nothing Then Return parseStartIndex
                        node.Extras = style
                        pos = closeBracePos + 1
                    End If
                End If
            End If

            '-------------------------------------
            ' collect everything up to the next token begin or quotes block
            Dim isQuotesBlock As Boolean = False, textBegin As Integer = pos
            If optionEnd <> -1 Then pos = optionEnd
            If pos < template.Length Then
                ' A chunk starting with a quote turns off trailing-space trimming for the rest of
                ' this call, so quoted spaces survive.
                If tokenChar = """"c Then quickMode = False
                Do
                    '-------------------------------------
                    ' whatever the next token is, check for quotes first
                    pos = template.IndexOfAny(stopChars, pos)
                    If pos = -1 OrElse template(pos) <> """"c Then Exit Do

                    '-------------------------------------
                    ' quotes block => find end of quotes block, ignoring escaped quotes
                    isQuotesBlock = True
                    ' A quote preceded by a backslash is escaped and does not close the block.
                    Do
                        pos = template.IndexOf(""""c, pos + 1)
                    Loop While pos <> -1 AndAlso template(pos - 1) = "\"c
                    ' An unclosed quote leaves pos at -1, so the rest of the template becomes
                    ' text.
                    If pos = -1 Then Exit Do
                    pos += 1
                Loop

                Dim text As String = Nothing
                If pos = -1 Then
                    ' no further token: take the rest
                    If textBegin < template.Length Then text = template.Substring(textBegin, template.Length - textBegin)
                    pos = template.Length
                ElseIf template(pos) = "\"c Then
                    ' path separator ends the text
                    pos += 1
                    ' The backslash stays in the text, so each path segment ends its own node.
                    ' HasEmptyTags, SplitTagValues and the absolute-path check in Format look for
                    ' it in node values.
                    text = template.Substring(textBegin, pos - textBegin)
                ElseIf quickMode Then
                    ' cut off trailing white space
                    Dim lastSignificantChar As Integer = pos - 1
                    While lastSignificantChar >= textBegin AndAlso Char.IsWhiteSpace(template(lastSignificantChar))
                        lastSignificantChar -= 1
                    End While
                    ' If only white space was found, no text is added, so an argument made only of
                    ' spaces fails as empty.
                    If lastSignificantChar >= textBegin Then text = template.Substring(textBegin, lastSignificantChar + 1 - textBegin)
                ElseIf pos > textBegin Then
                    ' text contains at least one char, so also enter it in token tree
                    text = template.Substring(textBegin, pos - textBegin)
                End If

                If text IsNot Nothing Then node.Value &= RemoveEscapes(text)
            End If

            ' if there was any content added, add it
            If node.Tag <> MusicBee.Media.TagCode.None OrElse node.Value.Length > 0 OrElse node.Details IsNot Nothing OrElse node.Extras IsNot Nothing OrElse isQuotesBlock Then tokens.Add(node)
        End While

        ' The top-level call succeeds at the end of the string. Nested calls must have found a
        ' terminator, which they consume, and they succeed only if something was parsed or
        ' mustReachEnd allows an empty result.
        If terminators.Length = 0 Then
            Return -1
        ElseIf pos >= template.Length Then
            Return parseStartIndex
        Else
            pos += 1
            Return If(tokens.Count > 0 OrElse mustReachEnd, -1, parseStartIndex)
        End If
    End Function
    ''' <summary>
    ''' Stores the pattern tokens in SecondArgs and the compiled case-insensitive Regex in Payload;
    ''' only the first token's literal Value is used as the pattern. For an invalid pattern, the
    ''' exception message goes to _regexError and the False result makes the caller fail the
    ''' function.
    ''' </summary>
    Private Shared Function SetRegex(functionNode As QueryNode, patternNodes As TagValue()) As Boolean
        functionNode.SecondArgs = patternNodes
        Try
            functionNode.Payload = New Regex(patternNodes(0).Value, RegexOptions.IgnoreCase)
            Return True
        Catch ex As Exception
            _regexError = ex.Message
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Parses the left operand, the operator and the right operand of a condition, binds them to
    ''' functionNode and leaves pos after the terminator. Take &lt;Rating&gt;&gt;=3: the tag
    ''' consumes its own &gt;, and the next &gt; ends the left side. pos steps back onto that &gt;,
    ''' sees = after it and picks GreaterThanEqual, and then 3 is read up to the terminator.
    ''' </summary>
    Private Shared Function ParseCondition(template As String, ByRef pos As Integer, functionNode As QueryNode, terminator As Char) As Integer
        Dim parseStartIndex As Integer = pos
        '-------------------------------------
        ' parse left node and eat up terminator (comma etc.) as well
        Dim leftNodes As New List(Of TagValue), errorIndex As Integer = ParseTokens(template, pos, False, True, ComparisonTerminators, leftNodes)
        If errorIndex <> -1 Then
            Return errorIndex
        ElseIf leftNodes.Count = 0 Then
            Return parseStartIndex
        End If

        '-------------------------------------
        ' Find out comparison operator
        pos -= 1
        ' pos was stepped back onto the terminator that ParseTokens consumed, so that character
        ' can be read as the operator.
        If pos >= template.Length Then Return parseStartIndex
        Dim comparison As MusicBee.Media.QueryComparisonType
        If template(pos) = ","c OrElse template(pos) = ")"c Then
            comparison = MusicBee.Media.QueryComparisonType.LogicalFunction
            functionNode.Bind(leftNodes.ToArray, comparison)
            ' Consumes the , or ) again so the caller continues after it; a left side ended this
            ' way becomes a LogicalFunction condition with no right side.
            pos += 1
        Else
            Select Case template(pos)
                Case "="c : comparison = MusicBee.Media.QueryComparisonType.[Is]
                Case "<"c
                    If pos >= template.Length - 1 OrElse template(pos + 1) <> "="c Then
                        comparison = MusicBee.Media.QueryComparisonType.LessThan
                    Else
                        pos += 1 : comparison = MusicBee.Media.QueryComparisonType.LessThanEqual
                    End If
                Case ">"c
                    If pos >= template.Length - 1 OrElse template(pos + 1) <> "="c Then
                        comparison = MusicBee.Media.QueryComparisonType.GreaterThan
                    Else
                        pos += 1 : comparison = MusicBee.Media.QueryComparisonType.GreaterThanEqual
                    End If
                Case "!"c
                    ' A lone ! is not an operator; only != is accepted.
                    If pos >= template.Length - 1 OrElse template(pos + 1) <> "="c Then Return parseStartIndex
                    pos += 1 : comparison = MusicBee.Media.QueryComparisonType.[IsNot]
                Case Else : Return parseStartIndex
            End Select

            pos += 1 : SkipWhiteSpace(template, pos)
            If pos >= template.Length Then Return parseStartIndex

            '-------------------------------------
            ' parse right node and eat up terminator as well
            Dim rightNodes As New List(Of TagValue)
            ' The right side ends only at the caller's terminator, so an = or ! later in it is
            ' kept as text. For $and/$or, the first condition ends at a comma and the second at ).
            errorIndex = ParseTokens(template, pos, False, True, New Char() {terminator}, rightNodes)
            If errorIndex <> -1 Then Return errorIndex
            If rightNodes.Count = 0 Then Return parseStartIndex
            functionNode.Bind(leftNodes.ToArray, comparison, rightNodes.ToArray)
        End If
        '-------------------------------------
        ' successfully matched a comparison operator
        Return -1
    End Function
    ''' <summary>
    ''' nameEnd is the position of &gt; when the caller knows it, or -1 to search for it; the text
    ''' in between is resolved through TagCache.TryParseTag.
    ''' </summary>
    Private Shared Function TryParseTagName(template As String, nameBegin As Integer, nameEnd As Integer, ByRef tag As MusicBee.Media.TagCode) As Boolean
        If nameEnd = -1 Then
            nameEnd = template.IndexOf(">"c, nameBegin)
            If nameEnd = -1 Then Return False
        End If
        Return TagCache.TryParseTag(template.Substring(nameBegin, nameEnd - nameBegin), tag)
    End Function
    Private Shared Sub SkipWhiteSpace(template As String, ByRef pos As Integer)
        While pos < template.Length AndAlso Char.IsWhiteSpace(template(pos))
            pos += 1
        End While
    End Sub
    Private Shared Function RemoveEscapes(text As String) As String ' remove quotes and \ escapes
        Dim quotePos As Integer = 0, closingQuotePos As Integer
        Do
            '-------------------------------------
            ' find opening quotes
            quotePos = text.IndexOf(""""c, quotePos)
            If quotePos = -1 Then Return text
            ' Outside a block, a quote after a backslash is escaped: the backslash is removed and
            ' the quote is kept. The next search starts at the old index, which is now past the
            ' kept quote, so a\"b becomes a"b.
            If quotePos <> 0 AndAlso text(quotePos - 1) = "\"c Then
                text = text.Remove(quotePos - 1, 1)
                If quotePos >= text.Length Then Return text
            Else
                ' Inside a block, each \" loses its backslash and keeps its quote. The first
                ' unescaped quote closes the block, and both delimiters are removed, so x"a,b"y
                ' becomes xa,by. Searching resumes at closingQuotePos - 1, which is the first
                ' character after the block once two characters are gone. An unclosed block is
                ' returned as it stands.
                closingQuotePos = quotePos + 1
                Do
                    closingQuotePos = text.IndexOf(""""c, closingQuotePos)
                    If closingQuotePos = -1 Then Return text
                    If text(closingQuotePos - 1) <> "\"c Then Exit Do
                    text = text.Remove(closingQuotePos - 1, 1)
                    If closingQuotePos >= text.Length Then Return text
                Loop
                text = text.Remove(closingQuotePos, 1).Remove(quotePos, 1)
                quotePos = closingQuotePos - 1
            End If
        Loop
    End Function

    ''' <summary>
    ''' Returns True when any tag the template uses is empty for file, or when a function node's
    ''' MatchesTags reports True. With folderPartOnly, only nodes up to the last one whose literal
    ''' text contains a backslash are checked, which is the folder part of a path template; if no
    ''' node has one, all nodes are checked.
    ''' </summary>
    Public Overridable Function HasEmptyTags(file As MediaFile, folderPartOnly As Boolean) As Boolean
        Dim lastIndex As Integer = Nodes.Length - 1
        If folderPartOnly Then
            For i As Integer = Nodes.Length - 1 To 0 Step -1
                If Nodes(i).Value.IndexOf("\"c) <> -1 Then
                    lastIndex = i
                    Exit For
                End If
            Next
        End If
        For i As Integer = 0 To lastIndex
            Dim node As TagValue = Nodes(i)
            If IsTagEmpty(file, node.Tag) Then Return True
            If CollectUsedTags(file, node.Details, Nothing) Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Returns the top-level tags that are empty for file, in template order with repeats kept.
    ''' Function nodes add to the same list through QueryNode.MatchesTags, and their return value is
    ''' ignored here.
    ''' </summary>
    Public Overridable Function CollectUsedTags(file As MediaFile) As List(Of MusicBee.Media.TagCode)
        Dim emptyTags As New List(Of MusicBee.Media.TagCode)
        For i As Integer = 0 To Nodes.Length - 1
            Dim node As TagValue = Nodes(i)
            If IsTagEmpty(file, node.Tag) Then emptyTags.Add(node.Tag)
            CollectUsedTags(file, node.Details, emptyTags)
        Next
        Return emptyTags
    End Function
    ''' <summary>
    ''' Returns whatever QueryNode.MatchesTags returns and passes the list on; a missing function
    ''' node gives False.
    ''' </summary>
    Private Shared Function CollectUsedTags(file As MediaFile, query As QueryNode, emptyTags As List(Of MusicBee.Media.TagCode)) As Boolean
        If query IsNot Nothing AndAlso query.MatchesTags(file, emptyTags) Then Return True
        Return False
    End Function
    ''' <summary>
    ''' With emptyTags Nothing, it stops at the first empty tag and returns True, so it works as a
    ''' yes/no test. With a list, it records every empty tag and returns True only when a nested
    ''' function reports True.
    ''' </summary>
    Public Shared Function CollectUsedTags(file As MediaFile, tokens As TagValue(), emptyTags As List(Of MusicBee.Media.TagCode)) As Boolean
        If tokens IsNot Nothing Then
            For Each node As TagValue In tokens
                If IsTagEmpty(file, node.Tag) Then
                    If emptyTags Is Nothing Then Return True
                    emptyTags.Add(node.Tag)
                End If
                If CollectUsedTags(file, node.Details, emptyTags) Then Return True
            Next
        End If
        Return False
    End Function
    ''' <summary>
    ''' None, Rank and Random are generated during formatting and never count as empty.
    ''' DiscAndTrackNo is empty only when both the disc and the track number are missing. Any other
    ''' tag is empty when its value is empty or only space characters: "   " is empty, " a" is not,
    ''' and a tab is not treated as a space.
    ''' </summary>
    Private Shared Function IsTagEmpty(file As MediaFile, tag As MusicBee.Media.TagCode) As Boolean
        Select Case tag
            Case MusicBee.Media.TagCode.None, MusicBee.Media.TagCode.Rank, MusicBee.Media.TagCode.Random
                Return False
            Case MusicBee.Media.TagCode.DiscAndTrackNo
                Return Not (file.HasTagValue(MusicBee.Media.TagCode.DiscNo) OrElse file.HasTagValue(MusicBee.Media.TagCode.TrackNo))
            Case MusicBee.Media.TagCode.FileBitrate
                Return file.Bitrate.erv = 0
            Case Else
                Dim value As String = file.GetTagValue(tag)
                If value.Length = 0 Then Return True
                If value(0) <> " "c Then Return False
                Dim i As Integer = 1
                While i < value.Length AndAlso value(i) = " "c
                    i += 1
                End While
                Return i = value.Length
        End Select
    End Function

    Public Function ContainsTag(tag As MusicBee.Media.TagCode) As Boolean
        Return ContainsTag(Nodes, tag)
    End Function
    Private Shared Function ContainsTag(tokens As TagValue(), tag As MusicBee.Media.TagCode) As Boolean
        For i As Integer = 0 To tokens.Length - 1
            Dim node As TagValue = tokens(i)
            If node.Tag = tag Then Return True
            If ContainsTag(node.Details, tag) Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Besides node tags and nested argument arrays, this also searches the second condition of
    ''' $and/$or kept in Payload, and the two tag codes that $min, $max, $sum and $count keep in
    ''' Payload and Auxiliary.
    ''' </summary>
    Private Shared Function ContainsTag(query As QueryNode, tag As MusicBee.Media.TagCode) As Boolean
        If query Is Nothing Then Return False
        Select Case query.Kind
            Case FunctionKind.LogicalAnd, FunctionKind.LogicalOr
                If ContainsTag(DirectCast(query.Payload, QueryNode), tag) Then Return True
            Case FunctionKind.NumericMin, FunctionKind.NumericMax, FunctionKind.NumericSum, FunctionKind.NumericCount
                If DirectCast(query.Payload, MusicBee.Media.TagCode) = tag OrElse DirectCast(query.Auxiliary, MusicBee.Media.TagCode) = tag Then Return True
        End Select
        If query.LeftOperand IsNot Nothing AndAlso ContainsTag(query.LeftOperand, tag) Then Return True
        If query.Target IsNot Nothing AndAlso ContainsTag(query.Target, tag) Then Return True
        If query.FalseArgs IsNot Nothing AndAlso ContainsTag(query.FalseArgs, tag) Then Return True
        If query.TrueArgs IsNot Nothing AndAlso ContainsTag(query.TrueArgs, tag) Then Return True
        If query.SecondArgs IsNot Nothing AndAlso ContainsTag(query.SecondArgs, tag) Then Return True
        If query.ReplaceArgs IsNot Nothing AndAlso ContainsTag(query.ReplaceArgs, tag) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Reads tag values back out of file's path, treating each node's literal text as the separator
    ''' after its tag, then writes them to file and returns the tags it set. For template
    ''' &lt;Artist&gt;\&lt;Album&gt;\&lt;TrackNo&gt; - &lt;Title&gt; and path C:\M\Abba\Gold\01 -
    ''' SOS.mp3, the text from Abba up to the extension is used, giving Artist Abba, Album Gold,
    ''' TrackNo 01 and Title SOS.
    ''' </summary>
    Public Function SplitTagValues(file As MediaFile) As List(Of MusicBee.Media.TagCode)
        Dim previousTag As MusicBee.Media.TagCode
        Dim assignedTags As New List(Of MusicBee.Media.TagCode)
        Dim fileName As String = CStr(file.Path)
        Dim valuePos As Integer = 0
        ' Without a dot there is no extension to stop at, so nothing is assigned.
        Dim extensionPos As Integer = fileName.LastIndexOf("."c)
        If extensionPos = -1 Then Return assignedTags
        Dim folderPos As Integer = extensionPos
        ' Steps back one folder for every node whose text contains a backslash; in the example,
        ' two steps land on the backslash before Gold.
        For i As Integer = Nodes.Length - 1 To 0 Step -1
            If Nodes(i).Value.IndexOf("\"c) <> -1 Then
                folderPos = fileName.LastIndexOf("\"c, folderPos - 1)
                If folderPos = -1 Then Return assignedTags
            End If
        Next
        ' When the template begins with a tag, or its first node has no backslash, one more step
        ' is taken so that the first segment is included; in the example this lands before Abba.
        If Nodes(0).Value.IndexOf("\"c) = -1 OrElse Nodes(0).Tag <> MusicBee.Media.TagCode.None Then
            folderPos = fileName.LastIndexOf("\"c, folderPos - 1)
            If folderPos = -1 Then Return assignedTags
        End If
        ' Keeps only the text between the chosen backslash and the extension dot.
        fileName = fileName.Substring(folderPos + 1, extensionPos - folderPos - 1)
        For i As Integer = 0 To Nodes.Length - 1
            Dim node As TagValue = Nodes(i)
            ' A node with an empty separator takes the rest of the text. If more nodes follow it,
            ' the tag it filled is cleared again and parsing stops.
            If valuePos = -1 Then
                file.SetTagValue(previousTag, "")
                Exit For
            End If
            If node.Value.Length = 0 Then
                assignedTags.Add(node.Tag)
                file.SetTagValue(node.Tag, fileName.Substring(valuePos).Trim())
                valuePos = -1
            Else
                Dim separator As String = node.Value
                Dim separatorPos As Integer = fileName.IndexOf(separator, valuePos, StringComparison.OrdinalIgnoreCase)
                ' A separator that is not found stops parsing and leaves the tags set so far.
                If separatorPos = -1 Then Exit For
                Dim value As String = fileName.Substring(valuePos, separatorPos - valuePos).Trim()
                ' Track and disc numbers are written only when they parse as integers, so 01 is
                ' written. A non-numeric segment is skipped, but parsing still moves past it.
                If node.Tag = MusicBee.Media.TagCode.TrackNo OrElse node.Tag = MusicBee.Media.TagCode.DiscNo Then
                    Dim number As Integer
                    If Integer.TryParse(value, number) Then
                        assignedTags.Add(node.Tag)
                        file.SetTagValue(node.Tag, value)
                    End If
                Else
                    ' Filling AlbumArtist also fills Artist when the file has none.
                    If node.Tag = MusicBee.Media.TagCode.AlbumArtist AndAlso Not file.HasTagValue(MusicBee.Media.TagCode.Artist) Then
                        file.SetTagValue(MusicBee.Media.TagCode.Artist, value)
                        assignedTags.Add(MusicBee.Media.TagCode.Artist)
                    End If
                    assignedTags.Add(node.Tag)
                    file.SetTagValue(node.Tag, value)
                End If
                ' The search continues after this separator, and separators are matched
                ' case-insensitively.
                valuePos = separatorPos + separator.Length
            End If
            previousTag = node.Tag
        Next
        Return assignedTags
    End Function

    ''' <summary>
    ''' Renders in Display mode using this thread's shared builder. ToString copies the text out
    ''' before the next call on the same thread reuses the builder.
    ''' </summary>
    Public Function Format(file As MediaFile) As String
        Dim builder As StringBuilder = SharedBuilder
        If builder IsNot Nothing Then
            builder.Length = 0
        Else
            SharedBuilder = New StringBuilder(256)
            builder = SharedBuilder
        End If
        Format(file, Nodes, FormatMode.Display, builder)
        Return builder.ToString()
    End Function
    Public Function Format(file As MediaFile, mode As FormatMode) As String
        Dim builder As StringBuilder = SharedBuilder
        If builder IsNot Nothing Then
            builder.Length = 0
        Else
            SharedBuilder = New StringBuilder(256)
            builder = SharedBuilder
        End If
        Format(file, Nodes, mode, builder)
        Return builder.ToString()
    End Function
    ''' <summary>
    ''' Parses template on every call and renders it in Plain mode; a bad template renders as the
    ''' invalid-template message from ParseNodes.
    ''' </summary>
    Public Shared Function Format(file As MediaFile, template As String) As String
        Dim naming As New NamingTemplate
        naming.Parse(template)
        Return naming.Format(file, FormatMode.Plain)
    End Function
    ''' <summary>
    ''' Same as the Plain overload, but renders in UriEscaped mode.
    ''' </summary>
    Public Shared Function FormatUri(file As MediaFile, template As String) As String
        Dim naming As New NamingTemplate
        naming.Parse(template)
        Return naming.Format(file, FormatMode.UriEscaped)
    End Function
    ''' <summary>
    ''' Appends the FilePath rendering to the caller's builder and returns the root length computed
    ''' by the shared Format.
    ''' </summary>
    Protected Function FormatInto(file As MediaFile, builder As StringBuilder) As Integer
        Return Format(file, Nodes, FormatMode.FilePath, builder)
    End Function
    ''' <summary>
    ''' Renders tokens into builder and returns the length of a leading absolute path, or 0 when
    ''' there is none. mode can carry more than a base mode: ModeMask extracts the base mode, and
    ''' the bits from 8 upward carry a rank for the Rank tag. Each node appends its tag value or
    ''' function result, then any style control code, then its literal text.
    ''' </summary>
    Public Shared Function Format(file As MediaFile, tokens As TagValue(), mode As FormatMode, builder As StringBuilder) As Integer
        Dim rootLength As Integer = 0
        Dim baseMode As FormatMode = mode And FormatMode.ModeMask
        Dim hasControlCodes As Boolean = False
        Dim isRootPath As Boolean = False
        For i As Integer = 0 To tokens.Length - 1
            Dim node As TagValue = tokens(i)
            Dim value As String
            ' Nodes without a tag start with an empty value; function results are filled in
            ' further down.
            If node.Tag = MusicBee.Media.TagCode.None Then
                value = ""
            ElseIf baseMode = FormatMode.FilePath AndAlso node.Tag = MusicBee.Media.TagCode.FileName Then
                value = file.Path.fyo()
            ElseIf baseMode <> FormatMode.StyledDisplay AndAlso baseMode <> FormatMode.Styled Then
                value = file.GetTagValue(node.Tag)
            Else
                value = file.GetTagValueFormatted(node.Tag, baseMode)
            End If
            If baseMode = FormatMode.FilePath Then
                ' An absolute path at the start, meaning a drive letter with :\ or a \\ prefix,
                ' clears builder and opens the root. For D:\Music\<Artist>, the nodes are the text
                ' D:\, the text Music\, then Artist. The root stays open over both text nodes and
                ' closes when Artist arrives, giving a root length of 9.
                If i = 0 AndAlso node.Tag = MusicBee.Media.TagCode.None AndAlso node.Value.Length > 2 AndAlso ((node.Value(1) = ":"c AndAlso node.Value(2) = "\"c AndAlso Char.IsLetter(node.Value(0))) OrElse node.Value.StartsWith("\\", StringComparison.Ordinal)) Then
                    ' template starts with an absolute path
                    isRootPath = True
                    rootLength = node.Value.Length
                    builder.Length = 0
                ElseIf TagReader.MediaCatalog.TagRegistry.gkm(node.Tag) = -1 AndAlso value.IndexOf("\"c) <> -1 Then
                    value = value.Replace("\"c, AppSettings2.MapInvalidChar("\"c))
                End If
                If isRootPath Then
                    If node.Tag <> MusicBee.Media.TagCode.None OrElse node.Details IsNot Nothing Then
                        isRootPath = False
                        rootLength = builder.Length
                    End If
                End If
            End If
            ' Raw mode appends values and function results unchanged, skipping number padding,
            ' unknown-tag text and URI escaping.
            If baseMode = FormatMode.Raw Then
                If node.Details Is Nothing Then
                    builder.Append(value)
                Else
                    builder.Append(node.Details.Evaluate(file, mode))
                End If
            Else
                Dim isFunction As Boolean = False
                Select Case node.Tag
                    Case MusicBee.Media.TagCode.TrackNo
                        Dim trackNo As Integer
                        ' Pads short numbers using the TrackNoFormat pattern. With format 00, 7
                        ' becomes 07, while 12 stays as it is because it is not shorter than the
                        ' format, and text that does not parse is also left alone.
                        If value.Length > 0 AndAlso value.Length < TagSettings.TagWriteSettings.TrackNoFormat.Length AndAlso Integer.TryParse(value, trackNo) Then value = trackNo.ToString(TagSettings.TagWriteSettings.TrackNoFormat)
                    Case MusicBee.Media.TagCode.DiscAndTrackNo
                        Dim discText As String = file.GetTagValue(MusicBee.Media.TagCode.DiscNo)
                        Dim discNo As Integer
                        If discText.Length > 0 AndAlso discText.Length < TagSettings.TagWriteSettings.DiscNoFormat.Length AndAlso Integer.TryParse(discText, discNo) Then discText = discNo.ToString(TagSettings.TagWriteSettings.DiscNoFormat)
                        Dim trackText As String = file.GetTagValue(MusicBee.Media.TagCode.TrackNo)
                        Dim trackNo As Integer
                        If trackText.Length > 0 AndAlso trackText.Length < TagSettings.TagWriteSettings.TrackNoFormat.Length AndAlso Integer.TryParse(trackText, trackNo) Then trackText = trackNo.ToString(TagSettings.TagWriteSettings.TrackNoFormat)
                        ' A disc number that is empty, or that equals the DiscNoFormat text
                        ' itself, is left out and the track stands alone; # is used when there is
                        ' no track either. Otherwise disc and track are joined with
                        ' DiscAndTrackSeparator.
                        If discText.Length = 0 OrElse discText = TagSettings.TagWriteSettings.DiscNoFormat Then
                            If trackText.Length = 0 Then
                                value = "#"
                            Else
                                value = trackText
                            End If
                        Else
                            value = discText & TagSettings.TagWriteSettings.DiscAndTrackSeparator & trackText
                        End If
                    Case MusicBee.Media.TagCode.RatingLoveBan
                        Select Case file.GetTagValue(MusicBee.Media.TagCode.RatingLoveBan)
                            Case "L"
                                value = Localiser.GetText("Main.msg.Loved", "Loved")
                            Case "B"
                                value = Localiser.GetText("Main.msg.Banned", "Banned")
                            Case Else
                                value = Localiser.GetText("Main.msg.NLoved", "Not Loved")
                        End Select
                    Case MusicBee.Media.TagCode.Rating
                        value = If(file.aega() < 0, "No Rating", TextUtilities.FormatStarRating(file.aega()))
                    Case MusicBee.Media.TagCode.Rank
                        ' The rank comes from the upper bits of mode: a mode value of (3 << 8)
                        ' combined with a base mode below 256 gives 3. A rank of zero or less
                        ' prints nothing.
                        Dim rank As Integer = CInt(mode) >> 8
                        value = If(rank <= 0, "", rank.ToString())
                    Case MusicBee.Media.TagCode.Random
                        Dim randomNumber As Integer
                        ' Next(1, 1000000) gives 1 to 999999, padded to six digits, so 42 prints
                        ' as 000042.
                        SyncLock RandomGenerator
                            randomNumber = RandomGenerator.Next(1, 1000000)
                        End SyncLock
                        value = randomNumber.ToString("000000")
                    Case MusicBee.Media.TagCode.None, MusicBee.Media.TagCode.Highlight
                        ' Function nodes are marked so that their result bypasses URI escaping
                        ' below.
                        isFunction = True
                        If node.Details Is Nothing Then
                            value = ""
                        Else
                            value = node.Details.Evaluate(file, mode)
                            ' A leading ChrW(1) marks a result that carries control codes. It is
                            ' stripped here, and a single marker is added to the whole output at
                            ' the end.
                            If value.Length > 0 AndAlso value(0) = ChrW(1) Then
                                hasControlCodes = True
                                value = value.Substring(1)
                            End If
                        End If
                    Case Else
                        ' Modes ordered at or above Display replace an empty or all-space value
                        ' with unknown-tag text, except BitDepth, which stays empty. FilePath mode
                        ' uses the word Unknown followed by the tag description.
                        If baseMode >= FormatMode.Display Then
                            Dim j As Integer = 0
                            While j < value.Length AndAlso value(j) = " "c
                                j += 1
                            End While
                            If j = value.Length Then
                                If node.Tag = MusicBee.Media.TagCode.BitDepth Then
                                    value = ""
                                ElseIf baseMode <> FormatMode.FilePath Then
                                    value = TextUtilities.UnknownTagMessage(node.Tag)
                                Else
                                    value = "Unknown " & EnumHelper.GetDescription(node.Tag)
                                End If
                            End If
                        End If
                End Select
                ' Tag values go through EscapeDataString, which also escapes reserved characters
                ' such as /. The template's literal text below goes through EscapeUriString, which
                ' keeps them.
                If baseMode <> FormatMode.UriEscaped OrElse isFunction Then
                    builder.Append(value)
                Else
                    builder.Append(Uri.EscapeDataString(value))
                End If
            End If
            ' Style options produce output only in the two styled modes.
            If baseMode = FormatMode.StyledDisplay OrElse baseMode = FormatMode.Styled Then
                If node.Extras IsNot Nothing Then
                    hasControlCodes = True
                    builder.Append(node.Extras.ToControlCode())
                End If
            End If
            If baseMode <> FormatMode.UriEscaped Then
                builder.Append(node.Value)
            Else
                builder.Append(Uri.EscapeUriString(node.Value))
            End If
        Next
        ' Output with control codes gets one leading ChrW(1). If it already starts with one, the
        ' codes are scanned, with each ChrW(1) toggling between code and text. If no character
        ' lies outside a code, the output is cleared, so styling alone never appears as a result;
        ' otherwise the marker is added.
        If hasControlCodes Then
            If builder(0) <> ChrW(1) Then
                builder.Insert(0, ChrW(1))
            Else
                Dim hasText As Boolean = False
                Dim inControlCode As Boolean = False
                For j As Integer = 0 To builder.Length - 1
                    If builder(j) = ChrW(1) Then
                        inControlCode = Not inControlCode
                    ElseIf Not inControlCode Then
                        hasText = True
                        Exit For
                    End If
                Next
                If Not hasText Then
                    builder.Length = 0
                Else
                    builder.Insert(0, ChrW(1))
                End If
            End If
        End If
        Return rootLength
    End Function

    ''' <summary>
    ''' Quotes a value so that ParseTokens reads it back as literal text. Without a backslash, the
    ''' whole value is wrapped once and inner quotes become \", so AC/DC, live becomes "AC/DC,
    ''' live". With a backslash, each special character is quoted on its own so that backslashes
    ''' stay outside quotes, so a\b,c becomes a\b","c.
    ''' </summary>
    Public Shared Function EscapeValue(value As String) As String
        Dim pos As Integer = -1
        Dim isFirst As Boolean = True
        Do
            pos = value.IndexOfAny(CharsRequiringQuotes, pos + 1)
            If pos = -1 Then Return value
            If isFirst AndAlso value.IndexOf("\"c) = -1 Then Return """" & value.Replace("""", "\""") & """"
            ' A quote becomes \" and the search skips past it. Any other special character is
            ' wrapped in quotes, and pos += 2 skips the inserted quotes so they are not processed
            ' again.
            If value(pos) = """"c Then
                value = value.Substring(0, pos) & "\""" & value.Substring(pos + 1)
                pos += 1
            Else
                value = value.Substring(0, pos) & """" & value(pos) & """" & value.Substring(pos + 1)
                pos += 2
            End If
            isFirst = False
        Loop
    End Function

    ''' <summary>
    ''' Rebuilds the template text with display tag names and without escaping literal text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return BuildString(Nodes, True, False, False)
    End Function

    ''' <summary>
    ''' Rebuilds the template and replaces everything from the last dot with .*, so &lt;Artist&gt; -
    ''' &lt;Title&gt;.mp3 becomes &lt;Artist&gt; - &lt;Title&gt;.* and a template without a dot
    ''' simply gets .* appended.
    ''' </summary>
    Public Function ToPrefixPattern() As String
        Dim text As String = BuildString(Nodes, True, False, False)
        Dim dotPos As Integer = text.LastIndexOf("."c)
        If dotPos = -1 Then Return text & ".*"
        Return text.Substring(0, dotPos) & ".*"
    End Function

    ''' <summary>
    ''' Reverses parsing: each node becomes its &lt;tag&gt; or the function text from
    ''' QueryNode.Format, then its style option, then its literal text. escapeValues runs the
    ''' literal text through EscapeValue. quoteBackslashes also wraps text containing a backslash in
    ''' quotes, so a\b becomes "a\b".
    ''' </summary>
    Public Shared Function BuildString(tokens As TagValue(), useDisplayNames As Boolean, escapeValues As Boolean, quoteBackslashes As Boolean) As String
        Dim builder As New StringBuilder(256)
        If tokens IsNot Nothing Then
            For i As Integer = 0 To tokens.Length - 1
                Dim node As TagValue = tokens(i)
                If node.Tag <> MusicBee.Media.TagCode.None Then
                    builder.Append("<"c)
                    If Not useDisplayNames Then
                        builder.Append(node.Tag.ToString())
                    Else
                        builder.Append(TagCache.GetTagName(node.Tag))
                    End If
                    builder.Append(">"c)
                ElseIf node.Details IsNot Nothing Then
                    builder.Append(node.Details.Format(useDisplayNames))
                End If
                If node.Extras IsNot Nothing Then builder.Append(node.Extras.ToString())
                If node.Value IsNot Nothing Then
                    If Not escapeValues Then
                        builder.Append(node.Value)
                    ElseIf Not quoteBackslashes OrElse Not node.Value.Contains("\") Then
                        builder.Append(EscapeValue(node.Value))
                    Else
                        builder.Append("""" & EscapeValue(node.Value) & """")
                    End If
                End If
            Next
        End If
        Return builder.ToString()
    End Function

End Class
