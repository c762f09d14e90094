''' <summary>
''' Holds 7 sections (0 to 6), 10 column widths and 7 row heights. A Nothing font in any of the five
''' font fields means the matching shared font from Fonts is used.
''' </summary>
Friend NotInheritable Class FontSettings
    Public ReadOnly _sectionNames As String()
    ''' <summary>
    ''' Jagged array: the constructor allocates only the outer array of seven, so each section's
    ''' inner TagValue array stays Nothing until something assigns it.
    ''' </summary>
    Public ReadOnly _sectionItems As TagValue()()
    Public ReadOnly _sectionEnabled As Boolean()
    Public _customFontsEnabled As Boolean
    Public ReadOnly _sectionFonts As Font()
    Public ReadOnly _columnWidths As Integer()
    Public ReadOnly _rowHeights As Integer()
    ''' <summary>
    ''' The getters below do not consult these five flags; they fall back only when the matching
    ''' font field is Nothing.
    ''' </summary>
    Public _useCustomAlbum As Boolean
    Public _useCustomTrack As Boolean
    Public _useCustomArtist As Boolean
    Public _useCustomHeader As Boolean
    Public _useCustomFooter As Boolean
    Public _primaryFont As Font
    Public _secondaryFont As Font
    Public _tertiaryFont As Font
    Public _quaternaryFont As Font
    Public _quinaryFont As Font

    ''' <summary>
    ''' VB array bounds are upper indices, so New String(6) yields seven slots and New Integer(9)
    ''' yields ten; ReadOnly keeps these arrays fixed while their elements stay writable.
    ''' </summary>
    Public Sub New()
        Me._sectionNames = New String(6) {}
        Me._sectionItems = New TagValue(6)() {}
        Me._sectionEnabled = New Boolean(6) {}
        Me._sectionFonts = New Font(6) {}
        ' All widths and heights start at zero until filled in.
        Me._columnWidths = New Integer(9) {}
        Me._rowHeights = New Integer(6) {}
    End Sub

    ''' <summary>
    ''' Setting the field back to Nothing restores the shared fallback, and the four getters below
    ''' follow the same pattern.
    ''' </summary>
    Public Function GetPrimaryFont() As Font
        If Me._primaryFont IsNot Nothing Then
            Return Me._primaryFont
        End If
        Return Fonts.Default
    End Function

    Public Function GetSecondaryFont() As Font
        If Me._secondaryFont IsNot Nothing Then
            Return Me._secondaryFont
        End If
        Return Fonts.Bold
    End Function

    Public Function GetTertiaryFont() As Font
        If Me._tertiaryFont IsNot Nothing Then
            Return Me._tertiaryFont
        End If
        Return Fonts.Underline
    End Function

    Public Function GetQuaternaryFont() As Font
        If Me._quaternaryFont IsNot Nothing Then
            Return Me._quaternaryFont
        End If
        Return Fonts.Small
    End Function

    Public Function GetQuinaryFont() As Font
        If Me._quinaryFont IsNot Nothing Then
            Return Me._quinaryFont
        End If
        Return Fonts.SmallUnderline
    End Function
End Class
