' A button that opens the template editor for MyLibraries and passes the editor's callback on to
' every handler registered here. Handlers live in one multicast delegate field, changed by
' lock-free compare-and-swap loops, and RaiseAction invokes whatever delegate that field holds at
' that moment.
Imports System.Threading

Friend NotInheritable Class ActionControl
    Inherits AttachedButton

#Region "Member Variables"
    Private _actionHandler As EventHandler
#End Region

#Region "Methods"
    Public Sub New()
        MyBase.New()
        Me.InnerPadding = New Padding(2, 2, DisplayScale.BaseUnit + 6, 2)
        ' The lambda registered here opens the editor on this button's form, with an empty
        ' argument, and hands RaiseAction over as the callback.
        Me.gdd(Sub(sender As Object, e As EventArgs) TemplateEditorDialog.ShowEditor(Me.FindForm(), Me, CommandKind.MyLibraries, "", False, AddressOf Me.RaiseAction))
    End Sub

    Public Sub AttachActionHandler(handler As EventHandler)
        Dim current As EventHandler = _actionHandler
        Dim previous As EventHandler
        Do
            previous = current
            Dim combined As EventHandler = DirectCast([Delegate].Combine(previous, handler), EventHandler)
            ' The field is replaced only if it still holds previous; otherwise the newer value
            ' comes back and the loop retries, so a concurrent attach or detach is not lost.
            current = Interlocked.CompareExchange(_actionHandler, combined, previous)
        Loop While current IsNot previous
    End Sub

    Public Sub DetachActionHandler(handler As EventHandler)
        Dim current As EventHandler = _actionHandler
        Dim previous As EventHandler
        Do
            previous = current
            Dim remaining As EventHandler = DirectCast([Delegate].Remove(previous, handler), EventHandler)
            current = Interlocked.CompareExchange(_actionHandler, remaining, previous)
        Loop While current IsNot previous
    End Sub
#End Region

#Region "Event Handlers"
    Private Sub RaiseAction(sender As Object, e As EventArgs)
        ' Copying the field to a local first means the null check and the Invoke see the same
        ' delegate even if a detach runs between them.
        Dim handler As EventHandler = _actionHandler
        If handler IsNot Nothing Then
            handler.Invoke(Me, e)
        End If
    End Sub
#End Region

End Class
