' Represents one inline formatting tag, which is a colour, font, contrast or tab stop change or a
' reset to the default. It converts that tag between a readable {kind: value} form and a compact
' control code. Parse and ToString handle the readable form, while ToControlCode and
' FromControlCode carry only the kind and one integer. Fonts are cached in a shared list, so a tag
' stores only an index into it.
Imports System.Runtime.InteropServices

''' <summary>
''' Explicit layout puts every parameter field at offset 4, so they all share one integer and only
''' the one matching Kind is meaningful; paramint reads whichever one was set.
''' </summary>
<StructLayout(LayoutKind.Explicit)>
Friend NotInheritable Class StyleTag

    ''' <summary>
    ''' Used by Clone and FromControlCode to rebuild a tag from its kind and raw integer.
    ''' </summary>
    Private Sub New(ByVal tagKind As FormatTagKind, ByVal param As Integer)
        Kind = tagKind
        paramint = param
    End Sub

    Sub New(ByVal tagKind As FormatTagKind)
        Kind = tagKind
    End Sub

    Sub New(ByVal textColor As Color)
        Kind = FormatTagKind.ForeColor
        paramargb = textColor.ToArgb()
    End Sub

    ''' <summary>
    ''' Fonts are cached by trimmed name, style flags and size, with keys compared without regard to
    ''' case. A font that cannot be created is replaced by the message box font and cached under the
    ''' same key, so creation is not retried. Entries are only ever added, so a stored index stays
    ''' valid.
    ''' </summary>
    Sub New(ByVal fontName As String, ByVal fontStyles As FontStyle, ByVal fontSize As Single)
        Kind = FormatTagKind.ChangeFont
        fontName = fontName.Trim()
        Dim key As String = fontName & ChrW(CInt(fontStyles)) & fontSize.ToString()
        SyncLock fontKeyToIndex
            If Not fontKeyToIndex.TryGetValue(key, fontIndex) Then
                fontIndex = fonts.Count
                Dim loadedFont As Font
                Try
                    loadedFont = New Font(New FontFamily(fontName), fontSize, fontStyles)
                Catch
                    loadedFont = SystemFonts.MessageBoxFont
                End Try
                fonts.Add(loadedFont)
                fontKeyToIndex(key) = fontIndex
            End If
        End SyncLock
    End Sub

    Sub New(ByVal contrastValue As Integer)
        Kind = FormatTagKind.Contrast
        Contrast = contrastValue
    End Sub

    ''' <summary>
    ''' The kind is sent as one character and the integer as decimal digits, between two ChrW(1)
    ''' marks; an opaque black colour, for example, gives -16777216 as its digits.
    ''' </summary>
    Public Function ToControlCode() As String
        Return ChrW(1) & ChrW(CInt(Kind)) & paramint & ChrW(1)
    End Function

    Public Function GetColor() As Color
        Return Color.FromArgb(paramargb)
    End Function

    Public Function GetFont() As Font
        Return fonts(fontIndex)
    End Function

    ''' <summary>
    ''' Copies only the kind and the shared integer, so a font tag's clone points at the same cached
    ''' font.
    ''' </summary>
    Public Function Clone() As StyleTag
        Return New StyleTag(Kind, paramint)
    End Function

    Public Overrides Function ToString() As String
        Dim result As String

        Select Case Kind

            ' Alpha is not written; Parse always builds an opaque colour.
            Case FormatTagKind.ForeColor
                result = "{color: " & GetColor().R & "," & GetColor().G & "," & GetColor().B & "}"

            Case FormatTagKind.DefaultColor
                result = "{color: default}"

            Case FormatTagKind.ChangeFont
                Dim styleFont As Font = fonts(fontIndex)
                result = "{font: " & styleFont.FontFamily.Name & ";" & styleFont.Style.ToString() & ";" & styleFont.SizeInPoints.ToString() & "}"

            Case FormatTagKind.DefaultFont
                result = "{font: default}"

            Case FormatTagKind.Contrast
                result = "{contrast: " & Contrast & "}"

            Case FormatTagKind.DefaultContrast
                result = "{contrast: default}"

            Case FormatTagKind.TabStop
                result = "{tab: " & TabStop & "}"
        End Select

        ' Kinds with no case leave result as Nothing.
        Return result
    End Function

    Public Shared Function Parse(ByVal text As String) As StyleTag
        Dim index As Integer, indexEnd As Integer, component As Integer

        ' Each default form must match the remainder exactly, closing brace included, ignoring
        ' case.
        If text.StartsWith("{color:", StringComparison.OrdinalIgnoreCase) Then
            index = 7
            StyleTag.SkipWhitespace(text, index)
            If String.Compare(text.Substring(index), "default}", StringComparison.OrdinalIgnoreCase) = 0 Then Return New StyleTag(FormatTagKind.DefaultColor)
            Dim argb As Byte() = New Byte(2) {}
            ' Reads three components, each from 0 to 255; the first two end at commas and the last
            ' at the brace. For example, {color: 255, 128,0} gives 255, 128, 0.
            For component = 0 To 2
                StyleTag.SkipWhitespace(text, index)
                indexEnd = text.IndexOf(If(component < 2, ","c, "}"c), index)
                If indexEnd = -1 OrElse Not Byte.TryParse(text.Substring(index, indexEnd - index), argb(component)) Then Return Nothing
                index = indexEnd + 1
            Next
            Return New StyleTag(Color.FromArgb(CInt(argb(0)), CInt(argb(1)), CInt(argb(2))))
        End If

        If text.StartsWith("{font:", StringComparison.OrdinalIgnoreCase) Then
            index = 6
            StyleTag.SkipWhitespace(text, index)
            If String.Compare(text.Substring(index), "default}", StringComparison.OrdinalIgnoreCase) = 0 Then Return New StyleTag(FormatTagKind.DefaultFont)
            Dim fontStyles As FontStyle = FontStyle.Regular
            indexEnd = text.IndexOf(";"c, index)
            If indexEnd = -1 Then Return Nothing
            Dim fontName As String = text.Substring(index, indexEnd - index)
            index = indexEnd + 1
            StyleTag.SkipWhitespace(text, index)
            indexEnd = text.IndexOf(";"c, index)
            If indexEnd = -1 Then Return Nothing
            Dim fontStylesString As String = text.Substring(index, indexEnd - index)
            ' Semibold and Light become part of the family name rather than style flags. Other
            ' text is proper-cased and parsed as FontStyle flags, so bold, italic becomes Bold and
            ' Italic. An empty style means Regular.
            If fontStylesString.Length <> 0 Then
                If String.Compare(fontStylesString, "Semibold", StringComparison.OrdinalIgnoreCase) = 0 Then
                    fontName &= " Semibold"
                ElseIf String.Compare(fontStylesString, "Light", StringComparison.OrdinalIgnoreCase) = 0 Then
                    fontName &= " Light"
                Else
                    If Not [Enum].TryParse(Of FontStyle)(StrConv(fontStylesString, VbStrConv.ProperCase), fontStyles) Then Return Nothing
                End If
            End If

            index = indexEnd + 1
            StyleTag.SkipWhitespace(text, index)
            Dim fontSize As Single
            ' The size is everything after the second semicolon except the last character, which
            ' is taken to be the closing brace; for example, {font: Name;bold;9.5} gives Name,
            ' Bold, 9.5.
            If Not Single.TryParse(text.Substring(index, text.Length - 1 - index), fontSize) Then Return Nothing
            Try
                Return New StyleTag(fontName, fontStyles, fontSize)
            Catch
                Return Nothing
            End Try
        End If

        If text.StartsWith("{contrast:", StringComparison.OrdinalIgnoreCase) Then
            index = 10
            StyleTag.SkipWhitespace(text, index)
            If String.Compare(text.Substring(index), "default}", StringComparison.OrdinalIgnoreCase) = 0 Then Return New StyleTag(FormatTagKind.DefaultContrast)
            Dim parsedContrast As Byte
            ' Contrast must be from 0 to 255; the last character is dropped as the brace.
            If Not Byte.TryParse(text.Substring(index, text.Length - index - 1), parsedContrast) Then Return Nothing
            Return New StyleTag(CInt(parsedContrast))
        End If

        If text.StartsWith("{tab:", StringComparison.OrdinalIgnoreCase) Then
            index = 5
            StyleTag.SkipWhitespace(text, index)
            Dim tabStopValue As UShort
            ' Tab stops take values from 0 to 65535. TabStop is set after construction because no
            ' constructor takes it. A failed parse falls through to Nothing.
            If UShort.TryParse(text.Substring(index, text.Length - index - 1), tabStopValue) Then
                Dim c As New StyleTag(FormatTagKind.TabStop)
                c.TabStop = CInt(tabStopValue)
                Return c
            End If
        End If

        Return Nothing
    End Function

    Private Shared Sub SkipWhitespace(ByVal str As String, ByRef index As Integer)
        While index < str.Length AndAlso Char.IsWhiteSpace(str(index))
            index += 1
        End While
    End Sub

    ''' <summary>
    ''' Expects the text between the ChrW(1) marks: the first character is the kind and the rest are
    ''' the integer digits.
    ''' </summary>
    Public Shared Function FromControlCode(ByVal s As String) As StyleTag
        Return New StyleTag(CType(AscW(s.Chars(0)), FormatTagKind), CInt(s.Substring(1, s.Length - 1)))
    End Function

    <FieldOffset(0)>
    Public ReadOnly Kind As FormatTagKind
    <FieldOffset(4)>
    Private ReadOnly paramint As Integer
    <FieldOffset(4)>
    Private ReadOnly paramargb As Integer
    <FieldOffset(4)>
    Public ReadOnly Contrast As Integer
    <FieldOffset(4)>
    Private ReadOnly fontIndex As Integer
    <FieldOffset(4)>
    Public TabStop As Integer
    ''' <summary>
    ''' Shared by every tag and guarded by locking this dictionary whenever fonts are added.
    ''' </summary>
    Private Shared ReadOnly fontKeyToIndex As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly fonts As New List(Of Font)
End Class
