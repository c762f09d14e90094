''' <summary>
''' The highlighting rules of tracks and albums that the lists draw with. Settings.GuiSettings
''' loads and saves them; the active arrays hold only the enabled rules.
''' </summary>
Friend NotInheritable Class HighlightingRulesManager

    Public Shared FileRules As HighlightingRule() = {}
    Public Shared ActiveFileRules As HighlightingRule() = {}
    ''' <summary>
    ''' True when an enabled track rule also colours the text.
    ''' </summary>
    Public Shared AnyTextFileRules As Boolean
    Public Shared AlbumRules As HighlightingRule() = {}
    Public Shared ActiveAlbumRules As HighlightingRule() = {}

    ''' <summary>
    ''' Frees the icons of all rules, before the arrays are replaced.
    ''' </summary>
    Public Shared Sub Dispose()
        For Each rule As HighlightingRule In FileRules
            rule.Dispose()
        Next
        For Each rule As HighlightingRule In AlbumRules
            rule.Dispose()
        Next
    End Sub

End Class
