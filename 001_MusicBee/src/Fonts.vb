''' <summary>
''' Holds the shared fonts, all derived from one base font taken from the GUI settings or else the
''' system message-box font. Initialise must run before any field is read. Sizes are offsets or
''' ratios of the base point size. Styled variants fall back to unstyled fonts when the family
''' rejects a style. IsSameFont compares fonts by family name, point size and style.
''' </summary>
Friend Class Fonts
Public Shared [Default] As Font

Public Shared Underline As Font
Public Shared Bold As Font
Public Shared Italic As Font

Public Shared Big As Font
Public Shared BigBold As Font
Public Shared BigItalicBold As Font
Public Shared Big2Bold As Font
Public Shared Big3 As Font
Public Shared Big3Bold As Font
Public Shared Big5Bold As Font

Public Shared Small As Font
Public Shared SmallUnderline As Font
Public Shared SmallBold As Font
Public Shared Small2 As Font
Public Shared Tiny As Font

Shared Sub Initialise()
    [Default] = If(Settings.GuiSettings.DefaultFont Is Nothing, SystemFonts.MessageBoxFont, Settings.GuiSettings.DefaultFont)
    ' typically tahoma 8pt (6pt scaled for large fonts) -> Verdana 8pt (not scaled)
    ' Segoe UI 9pt (not scaled) also available

    Dim style As FontStyle = [Default].Style

    ' Example with an 8.25pt base: Small is 6.75pt, Small2 7.5pt, Tiny 5.75pt, Big 9pt and Big3
    ' 10.5pt.
    Small = New Font([Default].FontFamily, [Default].SizeInPoints * 6.75F / 8.25F, style, GraphicsUnit.Point)
    Small2 = New Font([Default].FontFamily, [Default].SizeInPoints - 0.75F, style, GraphicsUnit.Point)
    Tiny = New Font([Default].FontFamily, [Default].SizeInPoints * 5.75F / 8.25F, style, GraphicsUnit.Point)

    Dim bigSize As Single = [Default].SizeInPoints + 0.75F
    Big = New Font([Default].FontFamily, bigSize, style, GraphicsUnit.Point)
    ' Big3 is always regular rather than using the base style.
    Big3 = New Font([Default].FontFamily, [Default].SizeInPoints + 2.25F, FontStyle.Regular, GraphicsUnit.Point)

    Try ' if font doesn't support Underline, Italic, Bold styles (e.g Verdana), then an exception will be thrown
        Underline = New Font([Default], FontStyle.Underline)
        SmallUnderline = New Font(Small, FontStyle.Underline)
    Catch
        Underline = [Default]
        SmallUnderline = Small
    End Try

    Try
        Italic = New Font([Default], FontStyle.Italic)
    Catch
        Italic = [Default]
    End Try

    ' Any failure in this block sends every bold variant to the fallbacks below, replacing any
    ' already created here. The big fallbacks keep their sizes but use the base style.
    Try
        SmallBold = New Font(Small, FontStyle.Bold)
        Bold = New Font([Default], FontStyle.Bold)
        BigBold = New Font([Default].FontFamily, bigSize, FontStyle.Bold, GraphicsUnit.Point)
        Big2Bold = New Font([Default].FontFamily, [Default].SizeInPoints + 1.5F, FontStyle.Bold, GraphicsUnit.Point)
        Big3Bold = New Font([Default].FontFamily, [Default].SizeInPoints + 2.25F, FontStyle.Bold, GraphicsUnit.Point)
        Big5Bold = New Font([Default].FontFamily, [Default].SizeInPoints + 3.75F, FontStyle.Bold, GraphicsUnit.Point)
        BigItalicBold = New Font([Default].FontFamily, bigSize, FontStyle.Bold Or FontStyle.Italic, GraphicsUnit.Point)
    Catch
        SmallBold = Small
        Bold = [Default]
        BigBold = New Font([Default].FontFamily, bigSize, style, GraphicsUnit.Point)
        BigItalicBold = BigBold
        Big2Bold = New Font([Default].FontFamily, [Default].SizeInPoints + 1.5F, style, GraphicsUnit.Point)
        Big3Bold = New Font([Default].FontFamily, [Default].SizeInPoints + 2.25F, style, GraphicsUnit.Point)
        Big5Bold = New Font([Default].FontFamily, [Default].SizeInPoints + 3.75F, style, GraphicsUnit.Point)
    End Try
End Sub

Shared Function IsSameFont(font1 As Font, font2 As Font) As Boolean
    ' Two Nothing values count as the same font; a single Nothing does not.
    If font1 Is Nothing OrElse font2 Is Nothing Then Return font1 Is font2
    ' Family names compare without regard to case, and properties other than family, size and
    ' style are not compared.
    Return font1 Is font2 OrElse
           (String.Compare(font1.FontFamily.Name, font2.FontFamily.Name, StringComparison.OrdinalIgnoreCase) = 0 AndAlso
            font1.SizeInPoints = font2.SizeInPoints AndAlso
            font1.Style = font2.Style)
End Function
End Class
