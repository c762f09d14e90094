''' <summary>
''' A text box that, through the lambda given to akaf, focuses itself and then opens the template
''' editor using its public kind, argument and refresh fields. SetCommandKind calls MarkSuppressed
''' on the base before it stores the new kind.
''' </summary>
Friend NotInheritable Class CommandItem2
    Inherits TextBoxControl

#Region "Member Variables"
    Public _commandArgument As String = ""
    Public _commandKind As CommandKind = CommandKind.MyLibraries
    Public _forceRefresh As Boolean = False
#End Region

#Region "Methods"
    Public Sub New()
        MyBase.New()
        Me.aokn = New Padding(2, 2, DisplayScale.BaseUnit + 6, 2)
        Me.akaf(Sub(sender As Object, e As EventArgs)
                    Me.FocusControl()
                    TemplateEditorDialog.ShowEditor(Me.FindForm(), Me, Me._commandKind, Me._commandArgument, Me._forceRefresh, Nothing)
                End Sub)
    End Sub
    Public Sub SetCommandKind(kind As CommandKind)
        MyBase.MarkSuppressed()
        Me._commandKind = kind
    End Sub
#End Region

End Class
