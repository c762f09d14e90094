''' <summary>
''' Carries an answer between threads. Cancel and Confirm set ResponseResult and only then signal
''' IsFinished, so a waiter reads the final answer. The answer defaults to Yes.
''' </summary>
Friend NotInheritable Class PendingPrompt
    Public ResponseResult As DialogResult = DialogResult.Yes
    Public MediaFiles As List(Of MediaFile)
    Public ReadOnly IsFinished As New System.Threading.ManualResetEvent(False)

    Public Sub New()
    End Sub

    Public Sub New(files As List(Of MediaFile))
        MediaFiles = files
    End Sub

    Public Sub Cancel()
        ResponseResult = DialogResult.Cancel
        IsFinished.Set()
    End Sub

    Public Sub Confirm()
        ResponseResult = DialogResult.Yes
        IsFinished.Set()
    End Sub
End Class
