''' <summary>
''' Builds a menu item that holds one application command and, when clicked, runs it through
''' Program.CommandRouter.ExecuteCommand with the item's Tag and a file list chosen by
''' SelectionSource. Shortcut text comes from KeyBindings.afzc for the command, except when a Tag is
''' supplied or suppressShortcut is set. RefreshShortcutText applies the same rule again later and
''' clears the text in those cases. When SelectionSource is CustomFiles, CustomItems must be
''' assigned before the click, since it is passed through as is.
''' </summary>
Friend Class CommandMenuItem
    Inherits ScreenAwareMenuItem

    Public SelectionSource As MenuCommandFlags = MenuCommandFlags.None
    Public CustomItems As IList(Of MediaFile)
    Private currentCommand As MusicBee.ApplicationCommand
    Private suppressShortcut As Boolean

    Public Sub New()
    End Sub

    Public Sub New(ByVal caption As String, ByVal command As MusicBee.ApplicationCommand)
        MyBase.New(caption)
        currentCommand = command
        KeyBindings.afzc(Me, command)
    End Sub

    Public Sub New(ByVal caption As String, ByVal command As MusicBee.ApplicationCommand, ByVal source As MenuCommandFlags, Optional ByVal tagValue As Object = Nothing)
        MyBase.New(caption)
        currentCommand = command
        SelectionSource = source
        Me.Tag = tagValue
        If tagValue Is Nothing Then
            KeyBindings.afzc(Me, command)
        End If
    End Sub

    ''' <summary>
    ''' This overload clears the shortcut text whatever noShortcut holds; noShortcut only changes
    ''' what later RefreshShortcutText calls do.
    ''' </summary>
    Public Sub New(ByVal caption As String, ByVal command As MusicBee.ApplicationCommand, ByVal noShortcut As Boolean, Optional ByVal tagValue As Object = Nothing)
        MyBase.New(caption)
        currentCommand = command
        Me.Tag = tagValue
        suppressShortcut = noShortcut
        ShortcutKeyDisplayString = Nothing
    End Sub

    Public Sub SetCommand(ByVal command As MusicBee.ApplicationCommand)
        currentCommand = command
        KeyBindings.afzc(Me, command)
    End Sub

    Public Sub RefreshShortcutText()
        If Me.Tag IsNot Nothing OrElse suppressShortcut Then
            ShortcutKeyDisplayString = Nothing
            Return
        End If
        KeyBindings.afzc(Me, currentCommand)
    End Sub

    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        MyBase.OnClick(e)
        ' An item whose command is None only gets the base click handling.
        If currentCommand <> MusicBee.ApplicationCommand.None Then
            Dim files As IList(Of MediaFile)
            Select Case SelectionSource
                Case MenuCommandFlags.NowPlayingFile
                    ' Wraps the playing file in a one-element array, or passes Nothing when
                    ' nothing is playing.
                    files = If(Player.CurrentMedia Is Nothing, Nothing, New MediaFile() {Player.CurrentMedia})
                Case MenuCommandFlags.CustomFiles
                    files = CustomItems
                Case MenuCommandFlags.SelectedFiles
                    files = StatusReporter.ikp(ContentType.Track)
                ' None or any other flag sends Nothing as the file list.
                Case Else
                    files = Nothing
            End Select
            Program.CommandRouter.ExecuteCommand(currentCommand, Me.Tag, files)
        End If
    End Sub

End Class
