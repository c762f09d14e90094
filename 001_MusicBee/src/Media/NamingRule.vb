' A value type pairing a tag field with rule text and optional conditional rules, copied through
' Clone.
Namespace Media
Friend Structure NamingRule
    Public Field As TagCode
    Public Text As String
    Public ConditionalRules As NamingConditionalRule
    Public Sub New(ByVal fieldCode As TagCode)
        Me.Field = fieldCode
        Me.Text = ""
    End Sub
    Public Sub New(ByVal fieldCode As TagCode, ByVal ruleText As String)
        Me.Field = fieldCode
        Me.Text = ruleText
    End Sub
    ''' <summary>
    ''' The copy gets its own cloned ConditionalRules, or Nothing when the source has none.
    ''' </summary>
    Public Function Clone() As NamingRule
        Dim rule As New NamingRule
        rule.Field = Me.Field
        rule.Text = Me.Text
        If Not Me.ConditionalRules Is Nothing Then rule.ConditionalRules = Me.ConditionalRules.Clone
        Return rule
    End Function
End Structure
End Namespace
