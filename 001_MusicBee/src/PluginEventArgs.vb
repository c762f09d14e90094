''' <summary>
''' Event data that carries a menu path, which ToString returns unchanged.
''' </summary>
Friend Class PluginEventArgs
    Inherits EventArgs

    Dim menuPath As String

    Public Sub New(ByVal menuPath As String)
        Me.menuPath = menuPath
    End Sub

    Public Overrides Function ToString() As String
        Return menuPath
    End Function

End Class
