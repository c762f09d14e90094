''' <summary>
''' Passes a yes/cancel decision from one side to a side waiting on Proceed. Cancel and Execute
''' store Action, and for one overload SelectedItem, before setting the event, so the waiter reads
''' them once released. The event stays set until Reset re-arms it with Yes.
''' </summary>
Friend Class QueryProceedEventArgs

    Public Proceed As New Threading.ManualResetEvent(False)
    Public Action As DialogResult = DialogResult.Yes
    Public Files As List(Of Media.MediaFile)
    Public SelectedItem As Object

    Public Sub New()
    End Sub

    Public Sub New(ByVal files As List(Of Media.MediaFile))
        Me.Files = files
    End Sub

    Public Sub Cancel()
        Me.Action = DialogResult.Cancel
        Me.Proceed.Set()
    End Sub

    Public Sub Execute()
        Me.Action = DialogResult.Yes
        Me.Proceed.Set()
    End Sub

    Public Sub Execute(ByVal selectedItem As Object)
        Me.Action = DialogResult.Yes
        Me.SelectedItem = selectedItem
        Me.Proceed.Set()
    End Sub

    Public Sub Reset()
        Me.Action = DialogResult.Yes
        Me.Proceed.Reset()
    End Sub
End Class
