Partial Class ThemeDefinitions
    ''' <summary>
    ''' Tooltip colours; the border is a full ColorScheme, not one colour.
    ''' </summary>
    Public Structure TipStyle
        Public TipBackColor As Color
        Public TipBorderStyle As ColorScheme
    End Structure
End Class
