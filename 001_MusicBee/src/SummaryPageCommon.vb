' Shared UI helpers: a set of fonts derived from one base font, a lenient year-or-date parser and
' a column description. Fonts.InitializeFonts has to run before any code reads the shared font
' fields, which stay Nothing until then. DateParser tries several cultures and trims trailing text
' before it gives up. ColumnDefinition identifies columns by tag code alone.
Imports System.Globalization

Friend NotInheritable Class Fonts
    Public Shared BaseFont As Font
    Public Shared UnderlineFont As Font
    Public Shared BoldFont As Font
    Public Shared ItalicFont As Font
    Public Shared RegularPlus075Font As Font
    Public Shared BoldPlus075Font As Font
    Public Shared BoldItalicPlus075Font As Font
    Public Shared BoldPlus15Font As Font
    Public Shared RegularPlus225Font As Font
    Public Shared BoldPlus225Font As Font
    Public Shared BoldPlus375Font As Font
    Public Shared BoldPlus425Font As Font
    Public Shared BoldPlus5Font As Font
    Public Shared SmallFont As Font
    Public Shared SmallUnderlineFont As Font
    Public Shared SmallBoldFont As Font
    Public Shared SmallerFont As Font
    Public Shared TinyFont As Font

    Public Shared Sub InitializeFonts()
        ' The configured GUI font is used when set, otherwise the system message-box font.
        BaseFont = If(Settings.GuiFont, SystemFonts.MessageBoxFont)

        Dim style As FontStyle = BaseFont.Style

        ' Sizes derive from the base size in points. For example, a 9 pt base gives Small 7.5 pt,
        ' Smaller 8.25 pt, Tiny about 6.27 pt and the +0.75 sizes 9.75 pt.
        SmallFont = New Font(BaseFont.FontFamily, BaseFont.SizeInPoints - 1.5F, style, GraphicsUnit.Point)
        SmallerFont = New Font(BaseFont.FontFamily, BaseFont.SizeInPoints - 0.75F, style, GraphicsUnit.Point)
        TinyFont = New Font(BaseFont.FontFamily, BaseFont.SizeInPoints * 5.75F / 8.25F, style, GraphicsUnit.Point)
        Dim lrgsz As Single = BaseFont.SizeInPoints + 0.75F
        RegularPlus075Font = New Font(BaseFont.FontFamily, lrgsz, style, GraphicsUnit.Point)
        RegularPlus225Font = New Font(BaseFont.FontFamily, BaseFont.SizeInPoints + 2.25F, FontStyle.Regular, GraphicsUnit.Point)
        ' Font constructors throw when the family lacks a style, so each style group falls back to
        ' the plain base or small font.
        Try
            UnderlineFont = New Font(BaseFont, FontStyle.Underline)
            SmallUnderlineFont = New Font(SmallFont, FontStyle.Underline)
        Catch ex As Exception
            UnderlineFont = BaseFont
            SmallUnderlineFont = SmallFont
        End Try
        Try
            ItalicFont = New Font(BaseFont, FontStyle.Italic)
        Catch ex As Exception
            ItalicFont = BaseFont
        End Try
        Try
            SmallBoldFont = New Font(SmallFont, FontStyle.Bold)
            BoldFont = New Font(BaseFont, FontStyle.Bold)
            BoldPlus075Font = New Font(BaseFont.FontFamily, lrgsz, FontStyle.Bold, GraphicsUnit.Point)
            BoldPlus15Font = New Font(BaseFont.FontFamily, BaseFont.SizeInPoints + 1.5F, FontStyle.Bold, GraphicsUnit.Point)
            BoldPlus225Font = New Font(BaseFont.FontFamily, BaseFont.SizeInPoints + 2.25F, FontStyle.Bold, GraphicsUnit.Point)
            BoldPlus375Font = New Font(BaseFont.FontFamily, BaseFont.SizeInPoints + 3.75F, FontStyle.Bold, GraphicsUnit.Point)
            BoldPlus425Font = New Font(BaseFont.FontFamily, BaseFont.SizeInPoints + 4.25F, FontStyle.Bold, GraphicsUnit.Point)
            BoldPlus5Font = New Font(BaseFont.FontFamily, BaseFont.SizeInPoints + 5.0F, FontStyle.Bold, GraphicsUnit.Point)
            BoldItalicPlus075Font = New Font(BaseFont.FontFamily, lrgsz, FontStyle.Bold Or FontStyle.Italic, GraphicsUnit.Point)
        Catch ex As Exception
            'use 'bad font' fallback only
            SmallBoldFont = SmallFont
            BoldFont = BaseFont
            ' The bold sizes are still created, but in the base style, so callers still get the
            ' expected sizes without bold.
            BoldPlus075Font = New Font(BaseFont.FontFamily, lrgsz, style, GraphicsUnit.Point)
            BoldItalicPlus075Font = BoldPlus075Font
            BoldPlus15Font = New Font(BaseFont.FontFamily, BaseFont.SizeInPoints + 1.5F, style, GraphicsUnit.Point)
            BoldPlus225Font = New Font(BaseFont.FontFamily, BaseFont.SizeInPoints + 2.25F, style, GraphicsUnit.Point)
            BoldPlus375Font = New Font(BaseFont.FontFamily, BaseFont.SizeInPoints + 3.75F, style, GraphicsUnit.Point)
            BoldPlus425Font = New Font(BaseFont.FontFamily, BaseFont.SizeInPoints + 4.25F, style, GraphicsUnit.Point)
            BoldPlus5Font = New Font(BaseFont.FontFamily, BaseFont.SizeInPoints + 5.0F, style, GraphicsUnit.Point)
        End Try

    End Sub

    Public Shared Function AreFontsEqual(f1 As Font, f2 As Font) As Boolean
        ' Two Nothing values count as equal, and exactly one Nothing counts as unequal.
        If (f1 Is Nothing OrElse f2 Is Nothing) Then Return f1 Is f2

        ' Otherwise the fonts need the same family name ignoring case, the same point size and the
        ' same style. The graphics unit is not compared, so equal point sizes match across units.
        Return (f1 Is f2) OrElse
            (String.Compare(f1.FontFamily.Name, f2.FontFamily.Name, StringComparison.OrdinalIgnoreCase) = 0 AndAlso
            f1.SizeInPoints = f2.SizeInPoints AndAlso
            f1.Style = f2.Style)
    End Function

End Class

Friend NotInheritable Class DateParser

    Private Shared _englishCulture As CultureInfo

    Public Shared Function TryParseYearOrDate(text As String, ByRef result As DateTime) As Boolean
        If String.IsNullOrEmpty(text) Then Return False
        ' A four-character text is treated only as a bare year: "1999" gives 1 January 1999, while
        ' "0000" or non-digits fail without trying a full date parse.
        If text.Length = 4 Then
            Dim val As Integer
            If Not Integer.TryParse(text, val) OrElse val <= 0 Then Return False
            result = New DateTime(val, 1, 1)
            Return True
        End If

        Dim d As DateTime
        If Not DateTime.TryParse(text, d) Then
            If text.Length > 4 AndAlso text.Chars(3) = ","c Then 'check for sat, 02 jan 2010 style format (should really have got this one above, but is failing, no idea why)
                text = text.Substring(4)
            End If

            If Not DateTime.TryParse(text, d) Then
                ' Guards the three-character trim below, which would fail on shorter text.
                If text.Length < 4 Then Return False
                ' The English culture is created on first use and cached in the shared field for
                ' later calls.
                If _englishCulture Is Nothing Then _englishCulture = New CultureInfo("en-us")
                If DateTime.TryParse(text, _englishCulture, DateTimeStyles.None, d) Then
                    result = d
                    Return True
                End If
                'check for 2002-06 style format by stripping off the month
                text = text.Substring(0, text.Length - 3)

                ' After the last three characters are dropped (for example "2002-06" becomes
                ' "2002"), the shortened text is tried with the current culture and then with
                ' English.
                If Not DateTime.TryParse(text, d) Then
                    If _englishCulture Is Nothing Then _englishCulture = New CultureInfo("en-us")
                    If Not DateTime.TryParse(text, _englishCulture, DateTimeStyles.None, d) Then Return False
                End If
            End If
        End If

        result = d
        Return True
    End Function


End Class

Friend NotInheritable Class ColumnDefinition
    Implements IEquatable(Of ColumnDefinition)

    Public Code As MusicBee.Media.TagCode
    Public Index As Integer
    Public Label As String
    Public ValueKind As MusicBee.DataType
    Public Category As TagFlags
    Public MinWidth As Integer
    Public Position As Integer
    Public MaxWidth As Integer
    Public Weight As Double = 0
    Public Alignment As HorizontalAlignment = HorizontalAlignment.Left
    Public Caption As String
    Public HeaderAlignment As HorizontalAlignment

    Public Sub New()
        ' MaxWidth starts at Integer.MaxValue and Weight at 0, so a new column has no upper width
        ' limit.
        Me.MaxWidth = Integer.MaxValue
        Me.Category = TagFlags.None
        Me.ValueKind = MusicBee.DataType.None
        Me.Position = 0
        Me.MaxWidth = Integer.MaxValue
    End Sub

    Public Function Clone() As ColumnDefinition
        ' Shallow copy: each field is copied by value or by reference, so assigning fields on the
        ' clone leaves this column unchanged.
        Return DirectCast(Me.MemberwiseClone(), ColumnDefinition)
    End Function

    Public Overloads Function Equals(columnHeading As ColumnDefinition) As Boolean Implements IEquatable(Of ColumnDefinition).Equals
        ' Two columns are equal when their Code matches, whatever their labels, widths or
        ' positions.
        Return (columnHeading.Code = Me.Code)
    End Function

    Public Overrides Function ToString() As String
        Return Me.Label
    End Function

End Class
