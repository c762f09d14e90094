' Parses LRC lyric text into time-stamped entries, joins entries back into plain text, and stamps
' the current playback position onto a line in a text editor. ParseLrc walks the text once with an
' index and handles each line by its first non-blank character: a run of line breaks, a bracketed
' tag, or plain text that continues the previous entry. IsLrc is ParseLrc succeeding on text that
' opens with "[". A line carrying several time tags yields one entry per time; the later copies
' are held in a pending list and merged in as the scan reaches their times. JoinLrc keeps only the
' text of each entry, and InsertTimestamp edits the text box directly.
Imports System.Text

Friend NotInheritable Class LrcParser
    ''' <summary>
    ''' The text must begin with "[" with no leading space, and it must hold at least one parsable
    ''' time tag, because ParseLrc returns Nothing otherwise.
    ''' </summary>
    Public Shared Function IsLrc(ByVal completionText As String) As Boolean
        If completionText IsNot Nothing AndAlso completionText.StartsWith("[") Then
            Return ParseLrc(completionText) IsNot Nothing
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns entries in line order, with the repeats from multi-time lines slotted in by time. It
    ''' returns Nothing in these cases: the input is Nothing; the text has no time tag; a "[" is not
    ''' closed by "]" on its own line; untagged text comes before any entry; or an exception is
    ''' raised during the scan.
    ''' </summary>
    Public Shared Function ParseLrc(ByVal completionText As String) As TextEntry()
        If completionText IsNot Nothing Then
            Try
                Dim listOfEdits As New List(Of TextEntry)
                Dim pendingEdits As New List(Of TextEntry)
                Dim lineTimes As New List(Of PlaybackTime)
                Dim nextPtd As PlaybackTime
                Dim possibleNextPtd As PlaybackTime
                Dim embeddedTime As PlaybackTime
                Dim foundTimes As Boolean = False
                ' Milliseconds from an [offset:] tag, subtracted from every time read after that
                ' tag; times read earlier keep their values.
                Dim substringOffset As Integer = 0

                Dim i As Integer = 0
                Do
                    While i < completionText.Length AndAlso (completionText(i) = " "c OrElse completionText(i) = ControlChars.Tab)
                        i += 1
                    End While

                    If i >= completionText.Length Then
                        Exit Do
                    End If

                    Dim doneSomething As Boolean = False
                    Select Case completionText(i)
                        ' A run of line breaks reaches this case only when it does not end a
                        ' tagged or text line, because those paths step past their own line
                        ' ending. Each LF in the run adds a blank line to the last entry, so a CR
                        ' LF pair counts once. The entry is written back because the list indexer
                        ' hands out a copy when TextEntry is a value type.
                        Case ControlChars.Lf, ControlChars.Cr
                            Do
                                If listOfEdits.Count > 0 AndAlso completionText(i) = ControlChars.Lf Then
                                    Dim lastEdit As TextEntry = listOfEdits(listOfEdits.Count - 1)
                                    lastEdit.Text &= Environment.NewLine
                                    listOfEdits(listOfEdits.Count - 1) = lastEdit
                                End If
                                i += 1
                                If i >= completionText.Length Then
                                    Exit Do
                                End If
                            Loop While completionText(i) = ControlChars.Cr OrElse completionText(i) = ControlChars.Lf
                        Case "["c
                            'scan for either a valid tag or an ending square bracket
                            Dim eTag As Integer = completionText.IndexOfAny(New Char() {"]"c, ControlChars.Cr, ControlChars.Lf}, i)
                            If eTag = -1 OrElse completionText(eTag) <> "]"c Then
                                'no valid tag
                                Return Nothing
                            End If
                            ' The colon is looked for only inside the brackets. The substring runs
                            ' from after "[" up to and including the colon, so "[ti:Song]" gives
                            ' "ti:".
                            Dim possiblePtdSubstrInclColon As Integer = completionText.IndexOf(":"c, i + 1, eTag - i - 1)
                            Dim possiblePtdSubstrExclColon As String
                            If possiblePtdSubstrInclColon = -1 Then
                                possiblePtdSubstrExclColon = Nothing
                            Else
                                possiblePtdSubstrExclColon = completionText.Substring(i + 1, possiblePtdSubstrInclColon - i)
                            End If
                            If String.Compare(possiblePtdSubstrExclColon, "offset:", StringComparison.OrdinalIgnoreCase) = 0 Then
                                ' The number starts eight characters after "[", just past
                                ' "offset:". For example, "[offset:500]" sets 500, and a value
                                ' that fails to parse sets 0. Scanning resumes after "]", so the
                                ' tag adds no entry.
                                Integer.TryParse(completionText.Substring(i + 8, eTag - i - 8), substringOffset)
                                i = eTag + 1
                            ElseIf possiblePtdSubstrExclColon Is Nothing OrElse possiblePtdSubstrExclColon.Length > 2 AndAlso "ar:al:ti:by:id:length:".IndexOf(possiblePtdSubstrExclColon, StringComparison.OrdinalIgnoreCase) <> -1 Then
                                doneSomething = True
                            Else
                                'read all time tags on a single line
                                lineTimes.Clear()
                                ' If the first tag is not a valid time, parsedTime is False. In
                                ' that case no time is recorded and the loop below stops at once,
                                ' but the text after the tag can still become an entry under the
                                ' condition at the end of this branch.
                                Dim parsedTime As Boolean = PlaybackTime.TryParse(completionText.Substring(i + 1, eTag - i - 1), nextPtd)
                                ' The offset is subtracted from the parsed time's milliseconds, so
                                ' a positive offset moves lines earlier.
                                nextPtd._milliseconds -= substringOffset
                                Dim possiblePtd As Integer = eTag + 1
                                While True
                                    If parsedTime Then
                                        lineTimes.Add(nextPtd)
                                        foundTimes = True
                                    End If
                                    While possiblePtd < completionText.Length AndAlso (completionText(possiblePtd) = " "c OrElse completionText(possiblePtd) = ControlChars.Tab)
                                        possiblePtd += 1
                                    End While
                                    ' Collecting stops at the end of the text, at the first
                                    ' character that is not "[", or after a failed first tag;
                                    ' possiblePtd then marks where the line's text begins.
                                    If possiblePtd = completionText.Length OrElse completionText(possiblePtd) <> "["c OrElse Not parsedTime Then
                                        Exit While
                                    End If
                                    Dim nextPossiblePtd As Integer = completionText.IndexOfAny(New Char() {"]"c, ControlChars.Cr, ControlChars.Lf}, possiblePtd)
                                    ' A following tag that is unclosed or not a time ends the run
                                    ' without being consumed, so it stays in the line text.
                                    If nextPossiblePtd = -1 OrElse completionText(nextPossiblePtd) <> "]"c OrElse Not PlaybackTime.TryParse(completionText.Substring(possiblePtd + 1, nextPossiblePtd - possiblePtd - 1), possibleNextPtd) Then
                                        Exit While
                                    End If
                                    nextPtd = possibleNextPtd
                                    nextPtd._milliseconds -= substringOffset
                                    possiblePtd = nextPossiblePtd + 1
                                End While

                                'with multiple times on one line the earliest one is used for the line itself
                                If lineTimes.Count > 1 Then
                                    ' For example, "[00:30.00][00:10.00]Chorus" sorts to 10 s then
                                    ' 30 s; this line's entry takes 10 s, and 30 s becomes a
                                    ' pending repeat below.
                                    lineTimes.Sort()
                                    nextPtd = lineTimes(0)
                                End If

                                'move pending lines that are not later than this line into the list
                                Dim iii As Integer = 0
                                While iii < pendingEdits.Count
                                    ' Pending repeats at or before this line's time are placed
                                    ' ahead of it, so the 30 s chorus above lands just before the
                                    ' first later line timed at 30 s or after. After a removal,
                                    ' iii stays put because the next item shifts into its slot.
                                    If pendingEdits(iii).Source > nextPtd Then
                                        iii += 1
                                    Else
                                        listOfEdits.Add(pendingEdits(iii))
                                        pendingEdits.RemoveAt(iii)
                                    End If
                                End While

                                Dim nextLineEnd As Integer
                                ' When the time tags run to the end of the text, the line text is
                                ' empty.
                                If possiblePtd = completionText.Length Then
                                    nextLineEnd = possiblePtd
                                Else
                                    nextLineEnd = completionText.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf}, possiblePtd)
                                    If nextLineEnd = -1 Then
                                        nextLineEnd = completionText.Length
                                    End If
                                End If
                                Dim possiblePathLine As String = completionText.Substring(possiblePtd, nextLineEnd - possiblePtd)

                                'remove time tags embedded in the line text
                                Dim iix As Integer = 0
                                While True
                                    iix = possiblePathLine.IndexOf("["c, iix)
                                    If iix = -1 Then
                                        Exit While
                                    End If
                                    Dim ixc As Integer = possiblePathLine.IndexOf("]"c, iix)
                                    ' Stripping stops at the first bracket pair that is unclosed
                                    ' or not a time, so any time tags after it stay in the text.
                                    If ixc = -1 OrElse Not PlaybackTime.TryParse(possiblePathLine.Substring(iix + 1, ixc - iix - 1), embeddedTime) Then
                                        Exit While
                                    End If
                                    possiblePathLine = possiblePathLine.Remove(iix, ixc - iix + 1)
                                End While

                                Dim possiblePathObject As New TextEntry(nextPtd, possiblePathLine)
                                Dim iv As Integer = 0
                                While True
                                    ' Angle-bracket tags holding only digits and colons, such as
                                    ' "<01:02>", are removed. Any other pair is skipped past, and
                                    ' a "<" with no later ">" is stepped over. An empty "<>" is
                                    ' also removed, since the check has no characters to reject.
                                    iv = possiblePathObject.Text.IndexOf("<"c, iv)
                                    If iv = -1 Then
                                        Exit While
                                    End If
                                    Dim iw As Integer = possiblePathObject.Text.IndexOf(">"c, iv + 1)
                                    If iw = -1 Then
                                        iv += 1
                                    Else
                                        Dim valid As Boolean = True
                                        For ii As Integer = iv + 1 To iw - 1
                                            If Not Char.IsDigit(possiblePathObject.Text(ii)) AndAlso possiblePathObject.Text(ii) <> ":"c Then
                                                valid = False
                                                Exit For
                                            End If
                                        Next
                                        If Not valid Then
                                            iv = iw + 1
                                        Else
                                            possiblePathObject.Text = possiblePathObject.Text.Remove(iv, iw - iv + 1)
                                        End If
                                    End If
                                End While

                                'the other times on the line are repeats of the same text
                                If lineTimes.Count > 1 Then
                                    ' Each extra time gets its own entry carrying the cleaned
                                    ' text; sorting keeps the earliest pending repeat first for
                                    ' the merge step above.
                                    For ie As Integer = 1 To lineTimes.Count - 1
                                        pendingEdits.Add(New TextEntry(lineTimes(ie), possiblePathObject.Text))
                                    Next
                                    pendingEdits.Sort()
                                End If
                                ' An entry is added when its time parsed, when it has text, or
                                ' when it would be the first entry; a failed tag with nothing
                                ' after it on a later line therefore adds nothing.
                                If parsedTime OrElse possiblePathObject.Text.Length > 0 OrElse listOfEdits.Count = 0 Then
                                    listOfEdits.Add(possiblePathObject)
                                End If
                                i = nextLineEnd + 1
                                If i >= completionText.Length Then
                                    Exit Do
                                End If
                                ' CR LF is treated as one line ending. A lone CR or LF is stepped
                                ' over by the +1 above, so the line-break case never sees it.
                                If completionText(nextLineEnd) = ControlChars.Cr AndAlso completionText(i) = ControlChars.Lf Then
                                    i += 1
                                    If i = completionText.Length Then
                                        Exit Do
                                    End If
                                End If
                            End If

                        Case Else
                            ' Untagged text before any entry means the text is not LRC. After the
                            ' first entry, such text is a continuation line for the previous
                            ' entry.
                            If listOfEdits.Count = 0 Then
                                Return Nothing
                            End If
                            doneSomething = True
                    End Select

                    If doneSomething Then
                        'add the line text to the last entry
                        Dim nextLineEnd As Integer = completionText.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf}, i)
                        If nextLineEnd = -1 Then
                            nextLineEnd = completionText.Length
                        End If
                        Dim lastEntry As TextEntry
                        ' The list is empty here only when a metadata or colonless tag comes
                        ' first, and that tag then starts an entry made with TextEntry's
                        ' parameterless constructor.
                        If listOfEdits.Count = 0 Then
                            lastEntry = New TextEntry()
                            listOfEdits.Add(lastEntry)
                        Else
                            lastEntry = listOfEdits(listOfEdits.Count - 1)
                            ' A NewLine joins the continuation to the existing text, so
                            ' "[00:05.00]Hello" followed by a line "world" gives one entry
                            ' "Hello", NewLine, "world".
                            lastEntry.Text &= Environment.NewLine
                        End If
                        lastEntry.Text &= completionText.Substring(i, nextLineEnd - i)
                        listOfEdits(listOfEdits.Count - 1) = lastEntry

                        i = nextLineEnd + 1
                        If i >= completionText.Length Then
                            Exit Do
                        End If
                        If completionText(nextLineEnd) = ControlChars.Cr AndAlso completionText(i) = ControlChars.Lf Then
                            i += 1
                            If i = completionText.Length Then
                                Exit Do
                            End If
                        End If
                    End If
                Loop

                ' Without any time tag the text is rejected even if it scanned cleanly. Leftover
                ' pending repeats are later than every line reached and are already sorted, so
                ' they go at the end.
                If foundTimes Then
                    'skip empty lines before the first line with text
                    listOfEdits.AddRange(pendingEdits)
                    ' Only entries up to the second-to-last are examined. The first one with text
                    ' other than a bare NewLine sets how many leading entries are dropped, so ["",
                    ' NewLine, "Hi", "Yo"] drops two. If none of them qualifies, nothing is
                    ' dropped.
                    For i2 As Integer = 0 To listOfEdits.Count - 1 - 1
                        If (Not String.IsNullOrEmpty(listOfEdits(i2).Text)) AndAlso (Not listOfEdits(i2).Text = Environment.NewLine) Then
                            If i2 > 0 Then
                                listOfEdits.RemoveRange(0, i2)
                            End If
                            Exit For
                        End If
                    Next
                    Return listOfEdits.ToArray
                End If
            Catch
            End Try
        End If
        ' Reached for Nothing input, for text with no time tags, and after any exception that the
        ' empty Catch swallowed.
        Return Nothing
    End Function

    ''' <summary>
    ''' Times are dropped. Each entry's text, which may already hold NewLines from blank or
    ''' continuation lines, is followed by one NewLine, so a non-empty result ends with a line
    ''' break. Nothing or an empty array gives "".
    ''' </summary>
    Public Shared Function JoinLrc(ByVal playlistPathTexts() As TextEntry) As String
        If playlistPathTexts Is Nothing OrElse playlistPathTexts.Length = 0 Then
            Return ""
        Else
            Dim playlistText As New StringBuilder(2048)
            For i As Integer = 0 To playlistPathTexts.Length - 1
                playlistText.Append(playlistPathTexts(i).Text)
                playlistText.Append(Environment.NewLine)
            Next
            Return playlistText.ToString
        End If
    End Function

    ''' <summary>
    ''' Replaces a leading bracket tag on the caret's line with the current playback position and
    ''' moves the caret to the start of the next line. Nothing happens when the caret is at the end
    ''' of the text.
    ''' </summary>
    Public Shared Sub InsertTimestamp(ByVal edit As TextBoxControl, ByVal playlistLineStartPositions As List(Of KeyValuePair(Of Integer, String)))
        'identify the start of the line where the text cursor is
        Dim cursorPosition As Integer = edit.CaretPosition
        Dim existingText As String = edit.Text

        If cursorPosition < existingText.Length Then

            Dim startIndex As Integer
            ' With the caret just before a CR, searching back from the caret itself would find
            ' that CR and give the next line's start, so the search begins one character earlier.
            ' For example, "ab" CR LF "cd" with the caret at 2 gives a line start of 0.
            If existingText(cursorPosition) = ControlChars.Cr Then
                startIndex = If(cursorPosition = 0, 0, existingText.LastIndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf}, cursorPosition - 1) + 1)
            Else
                startIndex = existingText.LastIndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf}, cursorPosition) + 1
            End If

            If startIndex < existingText.Length Then

                'remove existing square bracket tags when replacing
                Dim tagEndIndex As Integer
                If existingText(startIndex) <> "["c Then
                    tagEndIndex = startIndex
                Else
                    ' Only the first tag is replaced, and only when its "]" comes before any line
                    ' break; otherwise the stamp is inserted in front of the existing text.
                    tagEndIndex = existingText.IndexOfAny(New Char() {"]"c, ControlChars.Cr, ControlChars.Lf}, startIndex)
                    If tagEndIndex = -1 OrElse existingText(tagEndIndex) <> "]"c Then 'tag not definitely closed
                        tagEndIndex = startIndex
                    End If
                End If

                If tagEndIndex > startIndex Then
                    existingText = existingText.Remove(startIndex, tagEndIndex - startIndex + 1)
                End If

                'add the current playback time tag
                existingText = existingText.Insert(startIndex, "[" & PlaybackService.GetPosition().FormatWithStyle(TimeFormat.LrcTimestamp) & "]")

                'replace the text contents
                Dim crp As Integer = edit.GetScrollPosition()
                ' The caret and text recorded here are the editor's state before SetText replaces
                ' them.
                If playlistLineStartPositions IsNot Nothing Then
                    playlistLineStartPositions.Add(New KeyValuePair(Of Integer, String)(edit.CaretPosition, edit.Text))
                End If
                edit.SetText(existingText, ValidationFlag.Validate)

                'move the cursor down 1 line
                startIndex = existingText.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf}, startIndex)
                If startIndex = -1 Then
                    startIndex = existingText.Length
                ElseIf existingText(startIndex) = ControlChars.Lf Then
                    startIndex += 1
                Else
                    startIndex += 2
                End If

                If startIndex >= existingText.Length Then
                    startIndex = existingText.Length
                End If
                edit.CaretPosition = startIndex
                ' The scroll position read before SetText is restored so the view does not jump.
                edit.SetScrollPosition(crp)
            End If
        End If
    End Sub
End Class
