''' <summary>
''' Holds one set of lyrics with its source kind, provider and file. SetText normalises newlines,
''' keeps the raw text and parses it into timed lines with LrcParser. GetDisplayText rejoins the
''' parsed lines, or falls back to the raw text when there are none. IsRightToLeft estimates the
''' script direction from the raw text's character codes.
''' </summary>
Friend NotInheritable Class LyricsDocument
    Public Source As ArtworkSourceKind
    Public Provider As String
    Public SourceFile As FilePath2
    Public Lines As TextEntry()
    Private rawText As String

    Public Sub New()
        rawText = ""
    End Sub

    Public Sub New(kind As ArtworkSourceKind, text As String)
        Source = kind
        SetText(text)
    End Sub

    Public Sub New(kind As ArtworkSourceKind, text As String, file As FilePath2)
        Source = kind
        SourceFile = file
        SetText(text)
    End Sub

    Public Function GetRawText() As String
        Return rawText
    End Function

    Public Sub SetText(text As String)
        ' Null or empty input resets rawText and clears Lines, so GetDisplayText returns rawText.
        If String.IsNullOrEmpty(text) Then
            rawText = ""
            Lines = Nothing
            Return
        End If
        rawText = TextUtilities.NormalizeNewlines(text)
        Lines = LrcParser.ParseLrc(rawText)
    End Sub

    Public Function GetDisplayText() As String
        If Lines IsNot Nothing Then
            Return LrcParser.JoinLrc(Lines)
        End If
        Return rawText
    End Function

    ''' <summary>
    ''' true when most of the text is in a right to left script
    ''' </summary>
    Public Function IsRightToLeft() As Boolean
        Dim rtlCount As Integer = 0
        Dim ignoredCount As Integer = 0
        For index As Integer = 0 To rawText.Length - 1
            Dim code As Integer = AscW(rawText(index))
            Select Case code
                ' These five codes count neither way and are removed from the total.
                Case 10, 13, 32, 44, 46
                    ignoredCount += 1
                Case Else
                    If code >= 1425 AndAlso code <= 1524 Then
                        rtlCount += 1
                    End If
            End Select
        Next
        ' Needs a strict majority of the counted characters. With length 10 and 2 ignored, 8 are
        ' counted, so rtlCount must exceed 4. Empty text gives 0 > 0, which is False.
        Return rtlCount > (rawText.Length - ignoredCount) \ 2
    End Function
End Class
