' Holds one lyrics result from a web host and keeps its raw text and parsed segments in step.
' Every assignment to Text reparses it, and ParsedText prefers the segments whenever parsing
' produced some. IsRightToLeft inspects the raw text to choose reading direction.
Namespace Media
    Class LyricsInformation

#Region "Declarations"
        Public Host As WebHost
        Public SourceUrl As Url
        Public Segments As LyricsSegment()
        ''' <summary>
        ''' Never Nothing: the default constructor sets it to "" and the other constructors go
        ''' through the Text setter, which maps null or empty to "".
        ''' </summary>
        Private rawText As String
#End Region

#Region "Constructors"
        Public Sub New()
            rawText = ""
        End Sub
        Public Sub New(ByVal host As WebHost, ByVal text As String)
            Me.Host = host
            Me.Text = text
        End Sub
        Public Sub New(ByVal host As WebHost, ByVal text As String, ByVal sourceUrl As Url)
            Me.Host = host
            Me.SourceUrl = sourceUrl
            Me.Text = text
        End Sub
#End Region

#Region "Properties"
        Public Property Text() As String
            Get
                Return rawText
            End Get
            Set(ByVal value As String)
                If String.IsNullOrEmpty(value) Then
                    rawText = ""
                    Segments = Nothing
                Else
                    ' Each pair of carriage returns becomes Environment.NewLine before storing and
                    ' parsing, e.g. "a", CR, CR, "b" becomes "a", CR, LF, "b".
                    If value.IndexOf(Chr(13) & Chr(13), StringComparison.Ordinal) <> -1 Then ' 'rare' Lyricwiki bug
                        value = value.Replace(Chr(13) & Chr(13), Environment.NewLine)
                    End If
                    rawText = value
                    Segments = Lyrics.ParseLyrics(value)
                End If
            End Set
        End Property

        Public ReadOnly Property ParsedText() As String
            Get
                ' Segments is Nothing when the text was empty or ParseLyrics returned Nothing, and
                ' the raw text is used then.
                If Segments IsNot Nothing Then
                    Return Lyrics.GetText(Segments)
                Else
                    Return Text
                End If
            End Get
        End Property

        ''' <summary>
        ''' Counts Hebrew-block characters (U+0591 to U+05F4) against characters other than space,
        ''' period, comma, CR and LF. For example, 10 characters with 2 ignored leaves 8, so 5
        ''' Hebrew characters are needed; empty text gives 0 &gt; 0, which is false.
        ''' </summary>
        Public ReadOnly Property IsRightToLeft() As Boolean
            Get
                Dim rightToLeftCharCount As Integer = 0
                Dim ignoredCharCount As Integer = 0

                For charIndex As Integer = 0 To rawText.Length - 1
                    Select Case AscW(rawText(charIndex))
                        ' Exclude characters that are commonly shared with other writing systems
                        Case AscW(" "), AscW("."), AscW(","), AscW(vbCr), AscW(vbLf)
                            ignoredCharCount += 1

                        Case &H591 To &H5F4 ' Hebrew block
                            rightToLeftCharCount += 1
                    End Select
                Next

                ' returns true if more than half of the written (non-ignored) characters are right-to-left
                Return rightToLeftCharCount > (rawText.Length - ignoredCharCount) \ 2
            End Get
        End Property
#End Region

    End Class
End Namespace
