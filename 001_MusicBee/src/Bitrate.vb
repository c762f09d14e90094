''' <summary>
''' Holds a track bitrate as a kind plus a kilobit value, parses it in place from display text and
''' formats it back with ToString. The suffixes match without regard to case. A Cbr or Vbr value
''' formatted by ToString parses back to an equal Bitrate, and so does Lossless with a value of -1.
''' Abr text has no parse branch.
''' </summary>
Friend Structure Bitrate
    Public Kind As BitrateKind
    Public Value As Short

    ''' <summary>
    ''' Value stays zero. Empty uses this constructor with Unknown.
    ''' </summary>
    Public Sub New(ByVal rateKind As BitrateKind)
        Me.Kind = rateKind
    End Sub

    Public Sub New(ByVal rateKind As BitrateKind, ByVal rateValue As Short)
        Me.Kind = rateKind
        Me.Value = rateValue
    End Sub

    Public Shared Function Empty() As Bitrate
        Return New Bitrate(BitrateKind.Unknown)
    End Function

    ''' <summary>
    ''' The checks run in this order: null, the localised unknown text, Lossless, a trailing K, a
    ''' trailing K VBR, then a bare number. A parse failure sets Kind to Unknown and returns False.
    ''' A value of zero keeps its Cbr or Vbr kind but still returns False.
    ''' </summary>
    Public Function TryParse(ByVal text As String) As Boolean
        If (text Is Nothing) Then
            Me.Kind = BitrateKind.Unknown
            Return False
        ElseIf String.Compare(text, Localiser.UnknownText, StringComparison.OrdinalIgnoreCase) = 0 Then
            Me.Kind = BitrateKind.Unknown
            Return True
        ElseIf String.Compare(text, "Lossless", StringComparison.OrdinalIgnoreCase) = 0 Then
            Me.Kind = BitrateKind.Lossless
            Me.Value = -1
            Return True
        ElseIf text.EndsWith("K", StringComparison.OrdinalIgnoreCase) Then
            ' For "128K" the substring is "128", giving Cbr 128. If the parse fails,
            ' Short.TryParse has already set Value to zero.
            If (Not Short.TryParse(text.Substring(0, text.Length - 1), Me.Value)) Then
                Me.Kind = BitrateKind.Unknown
                Return False
            Else
                Me.Kind = BitrateKind.Cbr
                Return Me.Value <> 0
            End If
        ElseIf text.EndsWith("K VBR", StringComparison.OrdinalIgnoreCase) Then
            ' Strips the five characters of "K VBR", so "192k VBR" leaves "192".
            text = text.Substring(0, text.Length - 5)

            If (Not Short.TryParse(text, Me.Value)) Then
                Me.Kind = BitrateKind.Unknown
                Return False
            Else
                Me.Kind = BitrateKind.Vbr
                Return Me.Value <> 0
            End If
        ElseIf Not Short.TryParse(text, Me.Value) Then
            Me.Kind = BitrateKind.Unknown
            Return False
        Else
            Me.Kind = BitrateKind.Cbr

            ' A bare number of 16000 or more is taken as bits per second and scaled to kilobits,
            ' so "32000" becomes 32. Smaller numbers are kept as kilobits.
            If (Me.Value >= 16000) Then
                Me.Value = CShort(Me.Value \ 1000)
            End If

            Return Me.Value <> 0
        End If
    End Function

    Public Overrides Function ToString() As String
        Select Case Me.Kind
            Case BitrateKind.Vbr
                Return Me.Value.ToString() & "k VBR"
            Case BitrateKind.Cbr
                Return Me.Value.ToString() & "k"
            Case BitrateKind.Abr
                Return Me.Value.ToString() & "k ABR"
            Case BitrateKind.Lossless
                ' Lossless with a positive value prints like Cbr, so parsing that text gives Cbr
                ' rather than Lossless.
                If (Me.Value <= 0) Then
                    Return "Lossless"
                Else
                    Return Me.Value.ToString() & "k"
                End If
            Case Else
                Return Localiser.GetText("Main.msg.UnkBitrat", "Unknown Bitrate")
        End Select
    End Function

    ''' <summary>
    ''' Both fields must match, so two Unknown bitrates with different leftover values are not
    ''' equal.
    ''' </summary>
    Public Shared Operator =(ByVal left As Bitrate, ByVal right As Bitrate) As Boolean
        Return left.Kind = right.Kind AndAlso left.Value = right.Value
    End Operator

    Public Shared Operator <>(ByVal left As Bitrate, ByVal right As Bitrate) As Boolean
        Return left.Kind <> right.Kind OrElse Not (left.Value = right.Value)
    End Operator
End Structure
