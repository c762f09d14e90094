''' <summary>
''' Key event arguments that also carry an ApplicationCommand supplied alongside the key data.
''' </summary>
Friend NotInheritable Class CommandKeyEventArgs
    Inherits KeyEventArgs

    Public Command As MusicBee.ApplicationCommand

    Public Sub New(ByVal keyData As Keys, ByVal command As MusicBee.ApplicationCommand)
        MyBase.New(keyData)
        Me.Command = command
    End Sub
End Class
