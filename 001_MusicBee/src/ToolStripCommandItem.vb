''' <summary>
''' Menu item bound to an application command. A click runs the command through
''' MusicBeeApplication.Commands.Invoke with the item's Tag as its parameters. AutoSelectFiles
''' says which files go with it; with None the command looks up the active window's selection
''' itself.
''' </summary>
Friend Class ToolStripCommandItem
    Inherits Controls.CustomToolStripMenuItem

    Public AutoSelectFiles As FileAutoSelectMode = FileAutoSelectMode.None
    ''' <summary>The files passed when AutoSelectFiles is CustomFiles.</summary>
    Public Files As IList(Of Media.MediaFile)
    Private commandValue As ApplicationCommand

    Public Sub New(ByVal text As String, ByVal command As ApplicationCommand)
        MyBase.New(text)
        commandValue = command
    End Sub

    Public Sub New(ByVal text As String, ByVal command As ApplicationCommand, ByVal autoSelectFiles As FileAutoSelectMode, ByVal tag As Object)
        MyBase.New(text)
        commandValue = command
        Me.AutoSelectFiles = autoSelectFiles
        Me.Tag = tag
    End Sub

    Public ReadOnly Property Command As ApplicationCommand
        Get
            Return commandValue
        End Get
    End Property

    Public Sub SetCommand(ByVal command As ApplicationCommand)
        commandValue = command
    End Sub

    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        MyBase.OnClick(e)
        ' An item with no command (a submenu header such as Copy to Device with several devices)
        ' only opens its dropdown.
        If commandValue = ApplicationCommand.None Then Return
        Dim selectedFiles As IList(Of Media.MediaFile)
        Select Case AutoSelectFiles
            Case FileAutoSelectMode.PlayingFile
                ' With nothing playing no file is passed, and the command falls back to the
                ' window's selection.
                selectedFiles = If(Media.Player.CurrentMedia Is Nothing, Nothing, New Media.MediaFile() {Media.Player.CurrentMedia})
            Case FileAutoSelectMode.CustomFiles
                selectedFiles = Files
            Case FileAutoSelectMode.DisplayedFiles
                selectedFiles = MusicBeeMain.GetFiles(FileSelectMode.DisplayedFiles)
            Case Else
                selectedFiles = Nothing
        End Select
        MusicBeeApplication.Commands.Invoke(commandValue, Tag, selectedFiles)
    End Sub

End Class

''' <summary>
''' Which files a command menu item passes with its command.
''' </summary>
Friend Enum FileAutoSelectMode
    None = 0
    DisplayedFiles
    PlayingFile
    CustomFiles
End Enum

''' <summary>
''' The kind of a cell of the expanded album panel. ExpandedPanelCell keeps it in the bits
''' masked by &amp;HF0, so every value is a multiple of 16.
''' </summary>
Friend Enum ExpandedCellType
    Track = &H0
    DiscSeparator = &H10
    SubHeader = &H20
End Enum
