''' <summary>
''' Evaluates one function or condition node of a template against a media file, and turns the node
''' back into template text. Bind stores the operands and sorts each side into a data type once, so
''' a literal number, date or text is parsed ahead of time. Evaluate dispatches on Kind and formats
''' sub-expressions through NamingTemplate into a per-node scratch buffer. Conditional and logical
''' kinds go through Test, and an And/Or node keeps its second condition as another QueryNode in
''' Payload. Format rebuilds the template syntax, MatchesTags gathers the tags an evaluation would
''' read, and Clone gives an independent copy with its own scratch state.
''' </summary>
Friend NotInheritable Class QueryNode
	Public Kind As FunctionKind
	''' <summary>
	''' Operands of a comparison. Target stays as it was when the two-argument Bind overload is
	''' used, so it can be Nothing.
	''' </summary>
	Public LeftOperand() As TagValue, Comparison As MusicBee.Media.QueryComparisonType, Target() As TagValue ' tests
	Public TrueArgs() As TagValue, FalseArgs() As TagValue ' for logical functions
	''' <summary>
	''' Payload depends on Kind: an Integer count, width or group size, a Regex, a split separator,
	''' a date format string, an aggregate group tag, the second QueryNode of And/Or, or the
	''' ReflectedCall of a Script node. Auxiliary holds the split index arguments or the aggregate
	''' value tag.
	''' </summary>
	Public Payload As Object, Auxiliary As Object ' non-expression data used for calculation, ie formats and flags
	Public SecondArgs() As TagValue, ReplaceArgs() As TagValue ' params
	Public ArgumentLists()() As TagValue ' params
	Public FunctionName As String ' for scriptfunction
	''' <summary>
	''' Filled by Bind. The Double, Chapter and Comment markers mean that side is a literal already
	''' parsed into the matching number, date or text field below, so Test does not re-read it for
	''' each file.
	''' </summary>
	Private _compareType As MusicBee.DataType = MusicBee.DataType.String, _leftType As MusicBee.DataType = MusicBee.DataType.String, _rightType As MusicBee.DataType = MusicBee.DataType.String ' temp data storage to save allocating memory each iteration
	Private _leftText, _rightText As String, _leftNumber, _rightNumber As Double, _leftDate, _rightDate As Date
	''' <summary>
	''' Shared scratch buffer for Evaluate and Test. Test clears it, so Evaluate only calls Test
	''' where the buffer's earlier contents are no longer needed.
	''' </summary>
	Private ReadOnly _buffer As New Text.StringBuilder(128)

	Public Function GetTarget() As TagValue()
		Return Target
	End Function
	Public Sub SetTarget(args As TagValue())
		Target = args
	End Sub
	''' <summary>
	''' Deep-copies every argument array and a QueryNode payload, and copies the cached types and
	''' parsed literals. Auxiliary is assigned, not cloned. The copy gets its own buffer through the
	''' field initializer.
	''' </summary>
	Public Function Clone() As QueryNode
		Dim copy As New QueryNode With {.Kind = Kind, .LeftOperand = CloneArgs(LeftOperand), .Comparison = Comparison, .Target = CloneArgs(Target), .TrueArgs = CloneArgs(TrueArgs), .FalseArgs = CloneArgs(FalseArgs),
			.Payload = If(TypeOf Payload Is QueryNode, DirectCast(Payload, QueryNode).Clone(), Payload), .Auxiliary = Auxiliary,
			.SecondArgs = CloneArgs(SecondArgs), .ReplaceArgs = CloneArgs(ReplaceArgs), .FunctionName = FunctionName, ._compareType = _compareType, ._leftType = _leftType, ._rightType = _rightType, ._leftText = _leftText, ._rightText = _rightText, ._leftNumber = _leftNumber, ._rightNumber = _rightNumber, ._leftDate = _leftDate, ._rightDate = _rightDate}
		If ArgumentLists IsNot Nothing Then
			' Script nodes carry ArgumentLists; their resolved call is cloned so each copy fills
			' its own argument slots in Evaluate.
			If Payload IsNot Nothing Then copy.Payload = DirectCast(Payload, ReflectedCall).Clone
			ReDim copy.ArgumentLists(ArgumentLists.Length - 1)
			For i As Integer = 0 To ArgumentLists.Length - 1
				copy.ArgumentLists(i) = CloneArgs(ArgumentLists(i))
			Next
		End If
		Return copy
	End Function
	''' <summary>
	''' Nothing stays Nothing; otherwise each element is duplicated through its Copy method.
	''' </summary>
	Private Function CloneArgs(args As TagValue()) As TagValue()
		If args Is Nothing Then Return Nothing
		Dim copies(args.Length - 1) As TagValue
		For i As Integer = 0 To args.Length - 1
			copies(i) = args(i).Copy
		Next
		Return copies
	End Function

	''' <summary>
	''' Overload without a right-hand side. A compare type of None sends Test past both the number
	''' and the date paths into the text comparisons, and Target is left unchanged.
	''' </summary>
	Public Sub Bind(args As TagValue(), comparisonType As MusicBee.Media.QueryComparisonType)
		LeftOperand = args
		DetectType(args, _leftType, _leftNumber, _leftDate, _leftText)
		_compareType = MusicBee.DataType.None
		Comparison = comparisonType
	End Sub
	Public Sub Bind(args As TagValue(), comparisonType As MusicBee.Media.QueryComparisonType, targetArgs As TagValue())
		LeftOperand = args
		DetectType(args, _leftType, _leftNumber, _leftDate, _leftText)
		Comparison = comparisonType
		Target = targetArgs
		DetectType(targetArgs, _rightType, _rightNumber, _rightDate, _rightText)
		' The two sides are compared in their FunctionMask type only when both mask to the same
		' value; any mismatch falls back to String, so, for example, a number against a date is
		' compared as text.
		_compareType = If(((_leftType And MusicBee.DataType.FunctionMask) = (_rightType And MusicBee.DataType.FunctionMask)), _leftType And MusicBee.DataType.FunctionMask, MusicBee.DataType.String)
	End Sub
	Private Shared Sub DetectType(args As TagValue(), ByRef valueType As MusicBee.DataType, ByRef number As Double, ByRef dateValue As Date, ByRef literal As String)
		' Several pieces, or a tag that also carries literal text, can only be formatted, so they
		' are treated as text.
		If args.Length <> 1 OrElse (args(0).Value.Length > 0 AndAlso args(0).Tag <> 0) Then
			valueType = MusicBee.DataType.String : Return
		End If
		' A single nested function counts as numeric only for Len and the kinds from Min through
		' Modulus in the enum's order; every other nested function is text.
		If args(0).Details IsNot Nothing Then
			Select Case args(0).Details.Kind
				Case FunctionKind.Len, FunctionKind.Min To FunctionKind.Modulus
					valueType = MusicBee.DataType.Number : Return
				Case Else
					valueType = MusicBee.DataType.String : Return
			End Select
		End If
		' Tag 0 marks a literal. A number is tried before a date, so "2001" becomes the Double
		' marker with 2001 stored, not a date; text that is neither keeps its value in literal.
		If args(0).Tag = 0 Then
			If Double.TryParse(args(0).Value, number) Then
				valueType = MusicBee.DataType.Double
			ElseIf DateTime.TryParse(args(0).Value, dateValue) Then
				valueType = MusicBee.DataType.Chapter
			Else
				valueType = MusicBee.DataType.Comment : literal = args(0).Value
			End If
			Return
		End If
		' A single bare tag takes the data type registered for that tag.
		valueType = TagCache.GetDataType(args(0).Tag)
	End Sub

	''' <summary>
	''' Returns the node's value as text; true/false results are "T" or "F". The buffer is cleared
	''' first, so every branch starts formatting into an empty buffer.
	''' </summary>
	Public Function Evaluate(file As MediaFile, mode As FormatMode) As String
		_buffer.Length = 0
		Select Case Kind
			Case FunctionKind.Left, FunctionKind.Mid, FunctionKind.Right, FunctionKind.CutLeft, FunctionKind.CutRight
				NamingTemplate.Format(file, GetTarget(), mode, _buffer)
				Dim input As String = _buffer.ToString
				Dim count As Integer
				' A constant count is stored as an Integer in Payload; otherwise SecondArgs are
				' formatted per file, and text that does not parse leaves count at 0.
				If Payload IsNot Nothing Then
					count = DirectCast(Payload, Integer)
				Else
					_buffer.Length = 0
					NamingTemplate.Format(file, SecondArgs, mode, _buffer)
					Integer.TryParse(_buffer.ToString, count)
				End If

				' For "Hello" with count 2: Left gives "He", Mid and CutLeft give "llo" (the text
				' from that offset), Right gives "lo", CutRight gives "Hel". A count at or beyond
				' the length gives the whole text for Left and Right and "" for the others.
				Select Case Kind
					Case FunctionKind.Left : Evaluate = If(count >= input.Length, input, input.Substring(0, count))
					Case FunctionKind.Mid, FunctionKind.CutLeft : Evaluate = If(count >= input.Length, "", input.Substring(count))
					Case FunctionKind.Right : Evaluate = If(count >= input.Length, input, input.Substring(input.Length - count))
					Case FunctionKind.CutRight : Evaluate = If(count >= input.Length, "", input.Substring(0, input.Length - count))
				End Select

			Case FunctionKind.Contains, FunctionKind.IsMatch, FunctionKind.RxMatch
				' A target that is exactly one tag is read straight from the file instead of being
				' formatted. Genre is read as a joined list, with the second argument differing
				' between Contains and the regex kinds.
				Dim code As MusicBee.Media.TagCode = If(GetTarget().Length = 1, GetTarget()(0).Tag, MusicBee.Media.TagCode.None)
				Dim input As String
				If code <> 0 Then
					If code = MusicBee.Media.TagCode.Genre Then
						input = file.GetJoinedPeople(code, Kind <> FunctionKind.Contains)
					Else
						input = file.GetTagValue(code)
					End If
				Else
					NamingTemplate.Format(file, GetTarget(), mode, _buffer)
					input = _buffer.ToString
				End If
				Select Case Kind
					Case FunctionKind.IsMatch : Evaluate = If(DirectCast(Payload, Text.RegularExpressions.Regex).IsMatch(input), "T", "F")
					Case FunctionKind.RxMatch : Evaluate = DirectCast(Payload, Text.RegularExpressions.Regex).Match(input).Value
					Case Else
						_buffer.Length = 0
						NamingTemplate.Format(file, SecondArgs, mode, _buffer)
						' Case-insensitive substring test. An empty search text is found at index
						' 0, so it yields "T".
						Evaluate = If(input.IndexOf(_buffer.ToString, StringComparison.OrdinalIgnoreCase) = -1, "F", "T")
				End Select

			Case FunctionKind.Replace, FunctionKind.RxReplace
				NamingTemplate.Format(file, GetTarget(), mode, _buffer)
				Dim input As String = _buffer.ToString
				_buffer.Length = 0
				If Kind = FunctionKind.RxReplace Then
					NamingTemplate.Format(file, ReplaceArgs, mode, _buffer)
					input = DirectCast(Payload, Text.RegularExpressions.Regex).Replace(input, _buffer.ToString)
				Else
					NamingTemplate.Format(file, SecondArgs, mode, _buffer)
					Dim searchText As String = _buffer.ToString
					' An empty or absent search text returns the input unchanged and leaves before
					' the mode check below, so no U+0001 prefix is added on this path.
					If (searchText.Length = 0) OrElse (input.IndexOf(searchText) = -1) Then
						Evaluate = input : Exit Select
					End If
					_buffer.Length = 0
					NamingTemplate.Format(file, ReplaceArgs, mode, _buffer)
					input = input.Replace(searchText, _buffer.ToString)
				End If
				' In Chapter and Comment modes, a result that contains a U+0001 character gets one
				' more placed in front of it.
				Select Case mode And FormatMode.TypeMask
					Case FormatMode.Chapter, FormatMode.Comment
						Evaluate = If(input.IndexOf(ChrW(1)) = -1, input, ChrW(1) & input)
					Case Else
						Evaluate = input
				End Select

			Case FunctionKind.Split, FunctionKind.RSplit, FunctionKind.RxSplit
				NamingTemplate.Format(file, GetTarget(), mode, _buffer)
				' A plain split uses the Payload string as an exact separator and keeps empty
				' pieces, so the index positions match the separators in the text.
				Dim parts() As String = If(Kind = FunctionKind.RxSplit, DirectCast(Payload, Text.RegularExpressions.Regex).Split(_buffer.ToString), _buffer.ToString.Split(New String() {DirectCast(Payload, String)}, StringSplitOptions.None))
				_buffer.Length = 0
				NamingTemplate.Format(file, DirectCast(Auxiliary, TagValue()), mode, _buffer)
				Dim index As Integer
				' The index is 1-based and unparseable text becomes -1, which yields "". With
				' pieces "a","b","c", index 1 gives "a" for Split but "c" for RSplit (position 3 -
				' 1 = 2). Pieces are trimmed.
				If Not Integer.TryParse(_buffer.ToString, index) Then index = -1
				Evaluate = If(index < 1 OrElse index > parts.Length, "", parts(If(Kind = FunctionKind.RSplit, parts.Length - index, index - 1)).Trim)

			Case FunctionKind.Upper, FunctionKind.Lower
				NamingTemplate.Format(file, GetTarget(), mode, _buffer)
				Evaluate = If(Kind = FunctionKind.Upper, _buffer.ToString.ToUpper, _buffer.ToString.ToLower)

			Case FunctionKind.RomanNumerals
				NamingTemplate.Format(file, GetTarget(), mode, _buffer)
				Evaluate = TextUtilities.ToRoman(_buffer.ToString)

			Case FunctionKind.Trim
				NamingTemplate.Format(file, GetTarget(), mode, _buffer)
				Evaluate = _buffer.ToString.Trim

			Case FunctionKind.Pad
				NamingTemplate.Format(file, GetTarget(), mode, _buffer)
				Dim number As Integer
				' Payload is the digit count. For Payload 3 and text "7", the format "000" gives
				' "007". Non-integer text, or a width over 10, returns the text unchanged.
				If (Integer.TryParse(_buffer.ToString, number)) AndAlso (DirectCast(Payload, Integer) <= 10) Then
					Evaluate = number.ToString("0000000000".Substring(0, DirectCast(Payload, Integer)))
				Else
					Evaluate = _buffer.ToString
				End If

			Case FunctionKind.Len
				NamingTemplate.Format(file, GetTarget(), mode, _buffer)
				Evaluate = _buffer.ToString.Length.ToString

			Case FunctionKind.Abs
				NamingTemplate.Format(file, GetTarget(), mode, _buffer)
				' Dots are swapped for the configured decimal separator before parsing; text that
				' still fails to parse counts as 0.
				_buffer.Replace("."c, AppEnvironment.DecimalSeparator)
				Dim number As Double
				Double.TryParse(_buffer.ToString, number)
				Evaluate = (Math.Abs(number)).ToString

			Case FunctionKind.Group
				NamingTemplate.Format(file, GetTarget(), mode, _buffer)
				Dim input As String = _buffer.ToString
				' Empty text, or text starting with a non-letter, falls into the "0-9" group.
				If (input.Length = 0) OrElse (Not Char.IsLetter(input(0))) Then
					Evaluate = "0-9" : Exit Select
				End If
				Dim groupSize As Integer = DirectCast(Payload, Integer)
				If groupSize <= 0 Then groupSize = 2
				Dim letter As Char = Char.ToUpper(TextUtilities.FoldChar(input(0)))
				' Rounds the folded uppercase letter down to the start of its block and then
				' appends following letters up to the group size. With size 3, "E": 65 + (4 \ 3) *
				' 3 = 68, so "DEF". With "Z": 65 + 24 = 89, giving "YZ", because '[' is not a
				' letter and ends the loop. A size of 0 or less becomes 2.
				Dim code As Integer = AscW("A"c) + ((AscW(letter) - AscW("A"c)) \ groupSize) * groupSize
				input = ChrW(code)
				For i As Integer = 2 To groupSize
					code += 1
					letter = ChrW(code)
					If Not Char.IsLetter(letter) Then Exit For
					input &= letter
				Next
				Evaluate = input

			Case FunctionKind.Sort, FunctionKind.RemoveSortWords
				NamingTemplate.Format(file, GetTarget(), mode, _buffer)
				Dim input As String = _buffer.ToString
				If Kind = FunctionKind.Sort Then Evaluate = TrackComparer.GetSortString(input) : Exit Select
				Dim sortValue As String = TrackComparer.GetSortString(input)
				' When the sort string is the same as the input, nothing was moved and the input
				' is returned. Otherwise the part before the last ", " is kept; for example, a
				' sort string "X, Y" yields "X".
				If String.Compare(input, sortValue, StringComparison.Ordinal) = 0 Then
					Evaluate = input
				Else
					Dim commaIndex As Integer = sortValue.LastIndexOf(", ", StringComparison.Ordinal)
					Evaluate = If(commaIndex = -1, input, sortValue.Substring(0, commaIndex))
				End If

			Case FunctionKind.First
				' Artist uses the file's primary artist and Composer reads a value list; any other
				' target is formatted and split into a list. An empty list gives "".
				Dim code As MusicBee.Media.TagCode = If(GetTarget().Length = 1, GetTarget()(0).Tag, MusicBee.Media.TagCode.None)
				If code = MusicBee.Media.TagCode.Artist Then
					Evaluate = file.GetPrimaryArtist
				Else
					Dim values() As String
					If code = MusicBee.Media.TagCode.Composer Then
						values = file.GetValueList(CType(43, MusicBee.Media.TagCode))
					Else
						NamingTemplate.Format(file, GetTarget(), mode, _buffer)
						values = TextUtilities.SplitList(_buffer.ToString)
					End If
					Evaluate = If(values.Length = 0, "", values(0))
				End If

			Case FunctionKind.DateFormat
				NamingTemplate.Format(file, GetTarget(), mode, _buffer)
				' Up to four characters is kept as it is only when it is an integer, such as
				' "1999"; empty text fails the parse and gives "". Longer text must parse as a
				' date and is re-formatted with the Payload format string.
				If _buffer.Length <= 4 Then
					Dim year As Integer
					If Not Integer.TryParse(_buffer.ToString(), year) Then
						Evaluate = ""
					Else
						Evaluate = _buffer.ToString()
					End If
				Else
					Dim dateValue As DateTime
					If Not DateTime.TryParse(_buffer.ToString(), dateValue) Then
						Evaluate = ""
					Else
						Evaluate = dateValue.ToString(DirectCast(Payload, String))
					End If
				End If
			Case FunctionKind.Min, FunctionKind.Max, FunctionKind.Sum, FunctionKind.Count
				' Payload is the group tag and Auxiliary the value tag, matching the way Format
				' writes them.
				Dim total As Double = AppState.AggregateFunctions.Compute(file, Kind, DirectCast(Payload, MusicBee.Media.TagCode), DirectCast(Auxiliary, MusicBee.Media.TagCode))
				Evaluate = total.ToString
			Case FunctionKind.Add, FunctionKind.Subtract, FunctionKind.Multiply, FunctionKind.Divide, FunctionKind.Modulus
				' Both operands use the same separator swap as Abs, and unparseable text counts as
				' 0. Double division by 0 gives infinity or NaN text, and Mod by 0 gives NaN.
				Dim operand1 As Double, operand2 As Double
				NamingTemplate.Format(file, GetTarget(), mode, _buffer)
				_buffer.Replace("."c, AppEnvironment.DecimalSeparator)
				Double.TryParse(_buffer.ToString, operand1)
				_buffer.Length = 0
				NamingTemplate.Format(file, SecondArgs, mode, _buffer)
				_buffer.Replace("."c, AppEnvironment.DecimalSeparator)
				Double.TryParse(_buffer.ToString, operand2)
				Select Case Kind
					Case FunctionKind.Add : Evaluate = (operand1 + operand2).ToString
					Case FunctionKind.Subtract : Evaluate = (operand1 - operand2).ToString
					Case FunctionKind.Multiply : Evaluate = (operand1 * operand2).ToString
					Case FunctionKind.Divide : Evaluate = (operand1 / operand2).ToString
					Case FunctionKind.Modulus : Evaluate = (operand1 Mod operand2).ToString
				End Select

			Case FunctionKind.DoesNotFunctionsOp
				' Inverts Test's result.
				Evaluate = If(Test(file), "F", "T")

			Case FunctionKind.Script
				' The plugin is looked up by name only once, under a lock on the shared registry,
				' and a clone is kept in Payload so later calls skip the lookup. An unknown name
				' returns "" and stays unresolved.
				If Payload Is Nothing Then
					Dim plugin As ReflectedCall
					SyncLock PluginManager._pluginsByName
						If Not PluginManager._pluginsByName.TryGetValue(FunctionName, plugin) Then
							Evaluate = ""
							Exit Select
						End If
					End SyncLock
					Payload = plugin.Clone
				End If
				Dim scriptCall As ReflectedCall = DirectCast(Payload, ReflectedCall)
				For i As Integer = 0 To ArgumentLists.Length - 1
					' Each argument slot is filled by position; a Nothing argument list passes
					' Nothing, and every other list is formatted into text for this file.
					If ArgumentLists(i) Is Nothing Then scriptCall._arguments(i) = Nothing Else _buffer.Length = 0 : NamingTemplate.Format(file, ArgumentLists(i), mode, _buffer) : scriptCall._arguments(i) = _buffer.ToString
				Next
				Try
					Evaluate = scriptCall.Invoke
				Catch ex As Exception
					' A failing plugin call returns an error message as the value rather than
					' throwing.
					Evaluate = "$" & scriptCall.Name & " failed: " & ex.Message
				End Try
			Case Else
				' Covers the conditional kinds. And only tests its second node when the first
				' passed, Or only when the first failed, and both return "T"/"F" directly.
				Dim passed As Boolean = Test(file)
				Select Case Kind
					Case FunctionKind.And : If passed Then passed = DirectCast(Payload, QueryNode).Test(file)
						Evaluate = If(passed, "T", "F") : Exit Function
					Case FunctionKind.Or : If Not passed Then passed = DirectCast(Payload, QueryNode).Test(file)
						Evaluate = If(passed, "T", "F") : Exit Function
				End Select
				' If and IsNull-style nodes output whichever branch matches the condition,
				' formatted for this file.
				Dim args() As TagValue = If(passed, TrueArgs, FalseArgs)
				_buffer.Length = 0
				NamingTemplate.Format(file, args, mode, _buffer)
				Evaluate = _buffer.ToString
		End Select
	End Function

	''' <summary>
	''' Collects into tags the tags this node would read for this file; for the conditional kinds
	''' that is only the branch Test selects. The listed logical, regex and replace kinds add
	''' nothing and return False.
	''' </summary>
	Public Function MatchesTags(file As MediaFile, tags As Generic.List(Of MusicBee.Media.TagCode)) As Boolean
		Select Case Kind
			Case FunctionKind.If, FunctionKind.IsBracketsNull
				Dim args() As TagValue = If(Test(file), TrueArgs, FalseArgs)
				Return NamingTemplate.CollectUsedTags(file, args, tags)
			Case FunctionKind.And, FunctionKind.Or, FunctionKind.Replace, FunctionKind.Contains, FunctionKind.IsMatch, FunctionKind.RxMatch, FunctionKind.RxReplace, FunctionKind.RxSplit, FunctionKind.DoesNotFunctionsOp
				Return False
			Case Else
				Return NamingTemplate.CollectUsedTags(file, GetTarget(), tags)
		End Select
	End Function

	''' <summary>
	''' Evaluates the bound comparison for one file, re-reading only the sides that are not
	''' pre-parsed literals and keeping the values in the cached fields.
	''' </summary>
	Private Function Test(file As MediaFile) As Boolean
		If Comparison = MusicBee.Media.QueryComparisonType.LogicalFunction Then
			_buffer.Length = 0
			' A logical-function condition is true when its formatted text starts with "T", the
			' form Evaluate returns for true.
			NamingTemplate.Format(file, LeftOperand, 0, _buffer) : Return (_buffer.Length > 0) AndAlso (_buffer.Chars(0) = "T"c)
		End If
		If _compareType = MusicBee.DataType.Number Then
			' A side that is not a pre-parsed number is formatted and parsed on each call; a
			' failed parse leaves 0 in the field.
			If _leftType <> MusicBee.DataType.Double Then _buffer.Length = 0 : NamingTemplate.Format(file, LeftOperand, 0, _buffer) : Double.TryParse(_buffer.ToString, _leftNumber)
			If _rightType <> MusicBee.DataType.Double Then _buffer.Length = 0 : NamingTemplate.Format(file, Target, 0, _buffer) : Double.TryParse(_buffer.ToString, _rightNumber)
			Select Case Comparison
				Case MusicBee.Media.QueryComparisonType.LessThan : Return _leftNumber < _rightNumber
				Case MusicBee.Media.QueryComparisonType.LessThanEqual : Return _leftNumber <= _rightNumber
				Case MusicBee.Media.QueryComparisonType.Is : Return _leftNumber = _rightNumber
				Case MusicBee.Media.QueryComparisonType.IsNot : Return _leftNumber <> _rightNumber
				Case MusicBee.Media.QueryComparisonType.GreaterThanEqual : Return _leftNumber >= _rightNumber
				Case MusicBee.Media.QueryComparisonType.GreaterThan : Return _leftNumber > _rightNumber
			End Select
			' Comparison types without a numeric meaning, such as IsNull, are false here.
			Return False
		End If
		If _compareType = MusicBee.DataType.Date Then
			If _leftType <> MusicBee.DataType.Chapter Then
				_buffer.Length = 0
				NamingTemplate.Format(file, LeftOperand, 0, _buffer)
				' A bare four-character value is treated as a year: "1999" becomes "1999-01-01"
				' before parsing. A failed parse leaves the field at its default date.
				If _buffer.Length = 4 Then _buffer.Append("-01-01")
				DateTime.TryParse(_buffer.ToString, _leftDate)
			End If
			If _rightType <> MusicBee.DataType.Chapter Then
				_buffer.Length = 0
				NamingTemplate.Format(file, Target, 0, _buffer)
				If _buffer.Length = 4 Then _buffer.Append("-01-01")
				DateTime.TryParse(_buffer.ToString, _rightDate)
			End If
			Select Case Comparison
				Case MusicBee.Media.QueryComparisonType.LessThan : Return _leftDate < _rightDate
				Case MusicBee.Media.QueryComparisonType.LessThanEqual : Return _leftDate <= _rightDate
				Case MusicBee.Media.QueryComparisonType.Is : Return _leftDate = _rightDate
				Case MusicBee.Media.QueryComparisonType.IsNot : Return _leftDate <> _rightDate
				Case MusicBee.Media.QueryComparisonType.GreaterThanEqual : Return _leftDate >= _rightDate
				Case MusicBee.Media.QueryComparisonType.GreaterThan : Return _leftDate > _rightDate
			End Select
			Return False
		End If
		If _leftType <> MusicBee.DataType.Comment Then
			' A single bare tag is read directly. An IsNull test on AlbumArtist reads
			' AlbumArtistTagged instead, so it looks only at the tagged value.
			If LeftOperand.Length = 1 AndAlso LeftOperand(0).Tag <> 0 AndAlso LeftOperand(0).Value.Length = 0 Then
				_leftText = file.GetTagValue(If((Comparison = MusicBee.Media.QueryComparisonType.IsNull) AndAlso (LeftOperand(0).Tag = MusicBee.Media.TagCode.AlbumArtist), MusicBee.Media.TagCode.AlbumArtistTagged, LeftOperand(0).Tag))
			Else
				_buffer.Length = 0
				NamingTemplate.Format(file, LeftOperand, 0, _buffer)
				_leftText = _buffer.ToString
			End If
		End If
		' With no target, the earlier _rightText stays in place; IsNull, the only text test that
		' needs no right side, does not read it.
		If (Target IsNot Nothing) AndAlso (_rightType <> MusicBee.DataType.Comment) Then
			_buffer.Length = 0
			NamingTemplate.Format(file, Target, 0, _buffer)
			_rightText = _buffer.ToString
		End If
		Select Case Comparison
			Case MusicBee.Media.QueryComparisonType.IsNull : Return String.IsNullOrEmpty(_leftText)
			Case MusicBee.Media.QueryComparisonType.LessThan : Return FileServices.CompareText(_leftText, _rightText) < 0
			Case MusicBee.Media.QueryComparisonType.LessThanEqual : Return FileServices.CompareText(_leftText, _rightText) <= 0
			' Equality is ordinal and ignores case, while ordering comparisons go through
			' FileServices.CompareText.
			Case MusicBee.Media.QueryComparisonType.Is : Return (String.Compare(_leftText, _rightText, StringComparison.OrdinalIgnoreCase) = 0)
			Case MusicBee.Media.QueryComparisonType.IsNot : Return (String.Compare(_leftText, _rightText, StringComparison.OrdinalIgnoreCase) <> 0)
			Case MusicBee.Media.QueryComparisonType.GreaterThanEqual : Return FileServices.CompareText(_leftText, _rightText) >= 0
			Case MusicBee.Media.QueryComparisonType.GreaterThan : Return FileServices.CompareText(_leftText, _rightText) > 0
		End Select
		Return False
	End Function

	''' <summary>
	''' Writes "left op right". Literal text sides are quoted with inner quotes written as \" and
	''' other sides are written as expressions; IsNull and other comparison types write no operator.
	''' </summary>
	Private Sub AppendComparison(builder As Text.StringBuilder, useDisplayNames As Boolean)
		If _leftType = MusicBee.DataType.Comment Then
			builder.Append(""""c)
			builder.Append(NamingTemplate.BuildString(LeftOperand, useDisplayNames, False, False).Replace("""", "\"""))
			builder.Append(""""c)
		Else
			builder.Append(NamingTemplate.BuildString(LeftOperand, useDisplayNames, True, False))
		End If
		Select Case Comparison
			Case MusicBee.Media.QueryComparisonType.Is : builder.Append("="c)
			Case MusicBee.Media.QueryComparisonType.IsNot : builder.Append("!=")
			Case MusicBee.Media.QueryComparisonType.LessThan : builder.Append("<"c)
			Case MusicBee.Media.QueryComparisonType.LessThanEqual : builder.Append("<=")
			Case MusicBee.Media.QueryComparisonType.GreaterThan : builder.Append(">"c)
			Case MusicBee.Media.QueryComparisonType.GreaterThanEqual : builder.Append(">=")
		End Select
		If _rightType = MusicBee.DataType.Comment Then
			builder.Append(""""c)
			builder.Append(NamingTemplate.BuildString(Target, useDisplayNames, False, False).Replace("""", "\"""))
			builder.Append(""""c)
		Else
			builder.Append(NamingTemplate.BuildString(Target, useDisplayNames, True, False))
		End If
	End Sub
	''' <summary>
	''' Existing \" sequences are first turned back into plain quotes, so escaping again does not
	''' double them: a\"b and a"b both become a\"b.
	''' </summary>
	Private Function EscapeQuotes(value As String) As String
		If value.IndexOf(""""c) = -1 Then Return value
		Return value.Replace("\""", """").Replace("""", "\""")
	End Function

	Public Overrides Function ToString() As String
		Return Format(True)
	End Function
	''' <summary>
	''' Works in two passes: the first writes "$Name(" and, for conditional kinds, the condition;
	''' the second writes the remaining arguments and the closing parenthesis. And, Or and Not are
	''' complete after the first pass.
	''' </summary>
	Public Function Format(useDisplayNames As Boolean) As String
		Dim builder As New Text.StringBuilder(128)
		Select Case Kind
			Case FunctionKind.IsBracketsNull : builder.Append("$IsNull(") : builder.Append(NamingTemplate.BuildString(LeftOperand, useDisplayNames, True, False)) : builder.Append(",")
			Case FunctionKind.If : builder.Append("$If(")
				If Comparison = MusicBee.Media.QueryComparisonType.LogicalFunction Then builder.Append(NamingTemplate.BuildString(LeftOperand, useDisplayNames, True, False)) Else AppendComparison(builder, useDisplayNames)
				builder.Append(",")
			' Both halves of And/Or are written through AppendComparison, so each half appears as
			' its stored comparison.
			Case FunctionKind.And, FunctionKind.Or : builder.Append(If(Kind = FunctionKind.And, "$And(", "$Or(")) : AppendComparison(builder, useDisplayNames) : builder.Append(",") : DirectCast(Payload, QueryNode).AppendComparison(builder, useDisplayNames) : builder.Append(")")
			Case FunctionKind.DoesNotFunctionsOp : builder.Append("$Not(") : AppendComparison(builder, useDisplayNames) : builder.Append(")")
			Case FunctionKind.Left : builder.Append("$Left(")
			Case FunctionKind.Mid : builder.Append("$Mid(")
			Case FunctionKind.Right : builder.Append("$Right(")
			Case FunctionKind.RxMatch : builder.Append("$RxMatch(")
			Case FunctionKind.IsMatch : builder.Append("$IsMatch(")
			Case FunctionKind.Contains : builder.Append("$Contains(")
			Case FunctionKind.Replace : builder.Append("$Replace(")
			Case FunctionKind.RxReplace : builder.Append("$RxReplace(")
			Case FunctionKind.Split : builder.Append("$Split(")
			Case FunctionKind.RxSplit : builder.Append("$RxSplit(")
			Case FunctionKind.RSplit : builder.Append("$RSplit(")
			Case FunctionKind.Upper : builder.Append("$Upper(")
			Case FunctionKind.Lower : builder.Append("$Lower(")
			Case FunctionKind.RomanNumerals : builder.Append("$RomanNumerals(")
			Case FunctionKind.Trim : builder.Append("$Trim(")
			Case FunctionKind.Pad : builder.Append("$Pad(")
			Case FunctionKind.Len : builder.Append("$Len(")
			Case FunctionKind.Group : builder.Append("$Group(")
			Case FunctionKind.Sort : builder.Append("$Sort(")
			Case FunctionKind.RemoveSortWords : builder.Append("$RemoveSortWords(")
			Case FunctionKind.First : builder.Append("$First(")
			Case FunctionKind.DateFormat : builder.Append("$Date(")
			Case FunctionKind.Sum : builder.Append("$Sum(")
			Case FunctionKind.Min : builder.Append("$Min(")
			Case FunctionKind.Max : builder.Append("$Max(")
			Case FunctionKind.Count : builder.Append("$Count(")
			Case FunctionKind.Add : builder.Append("$Add(")
			Case FunctionKind.Subtract : builder.Append("$Sub(")
			Case FunctionKind.Multiply : builder.Append("$Mul(")
			Case FunctionKind.Divide : builder.Append("$Div(")
			Case FunctionKind.Abs : builder.Append("$Abs(")
			Case FunctionKind.Modulus : builder.Append("$Mod(")
			Case FunctionKind.CutLeft : builder.Append("$CutLeft(")
			Case FunctionKind.CutRight : builder.Append("$CutRight(")
			Case FunctionKind.Script : builder.Append("$"c) : builder.Append(If(Payload Is Nothing, FunctionName, DirectCast(Payload, ReflectedCall).Name)) : builder.Append("(")
		End Select
		Select Case Kind
			Case FunctionKind.If, FunctionKind.IsBracketsNull
				builder.Append(NamingTemplate.BuildString(TrueArgs, useDisplayNames, True, False))
				builder.Append(",")
				builder.Append(NamingTemplate.BuildString(FalseArgs, useDisplayNames, True, False))
				builder.Append(")")
			Case FunctionKind.Left, FunctionKind.Pad, FunctionKind.Mid, FunctionKind.Group, FunctionKind.Right, FunctionKind.DateFormat, FunctionKind.CutLeft, FunctionKind.CutRight
				builder.Append(NamingTemplate.BuildString(GetTarget(), useDisplayNames, True, False))
				builder.Append(",")
				' A constant stored in Payload is written in its own text form; otherwise
				' SecondArgs are written as an expression.
				If Payload IsNot Nothing Then
					builder.Append(Payload.ToString)
				Else
					builder.Append(NamingTemplate.BuildString(SecondArgs, useDisplayNames, True, False))
				End If
				builder.Append(")")
			Case FunctionKind.RxMatch, FunctionKind.IsMatch
				builder.Append(NamingTemplate.BuildString(GetTarget(), useDisplayNames, True, False))
				' A single plain literal pattern is written in quotes with its quotes escaped; a
				' tag or nested function is written as an expression.
				If (SecondArgs.Length <> 1 OrElse SecondArgs(0).Tag <> 0 OrElse SecondArgs(0).Details IsNot Nothing) Then
					builder.Append(",")
					builder.Append(NamingTemplate.BuildString(SecondArgs, useDisplayNames, True, False))
					builder.Append(")")
				Else
					builder.Append(",""")
					builder.Append(EscapeQuotes(NamingTemplate.BuildString(SecondArgs, useDisplayNames, False, False)))
					builder.Append(""")")
				End If
			Case FunctionKind.Replace, FunctionKind.RxReplace, FunctionKind.Contains
				builder.Append(NamingTemplate.BuildString(GetTarget(), useDisplayNames, True, False))
				builder.Append(",")
				If Kind = FunctionKind.RxReplace Then
					builder.Append(""""c)
					builder.Append(EscapeQuotes(NamingTemplate.BuildString(SecondArgs, useDisplayNames, False, False)))
					builder.Append(""",")
					builder.Append(NamingTemplate.BuildString(ReplaceArgs, useDisplayNames, True, False))
				Else
					builder.Append(NamingTemplate.BuildString(SecondArgs, useDisplayNames, True, True))
					If Kind = FunctionKind.Replace Then
						builder.Append(",")
						builder.Append(NamingTemplate.BuildString(ReplaceArgs, useDisplayNames, True, False))
					End If
				End If
				builder.Append(")")
			Case FunctionKind.Split, FunctionKind.RxSplit, FunctionKind.RSplit
				builder.Append(NamingTemplate.BuildString(GetTarget(), useDisplayNames, True, False))
				builder.Append(",")
				If Kind = FunctionKind.RxSplit Then
					builder.Append(""""c)
					builder.Append(EscapeQuotes(NamingTemplate.BuildString(SecondArgs, useDisplayNames, False, False)))
					builder.Append(""""c)
				Else
					' The plain separator comes from Payload and is passed through EscapeValue.
					builder.Append(NamingTemplate.EscapeValue(Payload.ToString))
				End If
				builder.Append(",")
				builder.Append(NamingTemplate.BuildString(DirectCast(Auxiliary, TagValue()), useDisplayNames, True, False))
				builder.Append(")")
			Case FunctionKind.Sort, FunctionKind.First, FunctionKind.Trim, FunctionKind.Len, FunctionKind.Upper, FunctionKind.Lower, FunctionKind.RomanNumerals, FunctionKind.RemoveSortWords, FunctionKind.Abs
				builder.Append(NamingTemplate.BuildString(GetTarget(), useDisplayNames, True, False))
				builder.Append(")")
			Case FunctionKind.Count, FunctionKind.Max, FunctionKind.Min, FunctionKind.Sum
				Dim valueTag As MusicBee.Media.TagCode
				' Count with a zero group tag leaves out the group argument; every other aggregate
				' writes "<group>," first. Tag names are display names or enum names depending on
				' useDisplayNames.
				If Kind <> FunctionKind.Count OrElse DirectCast(Payload, MusicBee.Media.TagCode) <> 0 Then
					builder.Append("<"c)
					Dim groupTag As MusicBee.Media.TagCode = DirectCast(Payload, MusicBee.Media.TagCode)
					If Not useDisplayNames Then builder.Append(groupTag.ToString) Else builder.Append(TagCache.GetTagName(groupTag))
					builder.Append(">,")
				End If
				builder.Append("<")
				valueTag = DirectCast(Auxiliary, MusicBee.Media.TagCode)
				If Not useDisplayNames Then builder.Append(valueTag.ToString) Else builder.Append(TagCache.GetTagName(valueTag))
				builder.Append(">)")
			Case FunctionKind.Add, FunctionKind.Subtract, FunctionKind.Multiply, FunctionKind.Divide, FunctionKind.Modulus
				builder.Append(NamingTemplate.BuildString(GetTarget(), useDisplayNames, False, False))
				builder.Append(",")
				builder.Append(NamingTemplate.BuildString(SecondArgs, useDisplayNames, False, False))
				builder.Append(")")
			Case FunctionKind.Script
				If ArgumentLists IsNot Nothing Then
					Dim last As Integer
					' Trailing unused argument slots are dropped, so only arguments up to the last
					' filled one are written.
					For last = (ArgumentLists.Length - 1) To 0 Step -1
						If ArgumentLists(last) IsNot Nothing Then Exit For
					Next
					For i As Integer = 0 To last
						If i > 0 Then builder.Append(",")
						builder.Append(NamingTemplate.BuildString(ArgumentLists(i), useDisplayNames, True, False))
					Next
				End If
				builder.Append(")")
		End Select
		Return builder.ToString()
	End Function
End Class
