''' <summary>
''' TextEventArgs carries one string, which it hands back through ToString. MediaLibraryRegistry
''' keeps three ordered TrackFileNamer arrays, one each for music, audiobooks and video, and works
''' out where a file belongs among them. GetItemsForKind picks the array for a kind. FindPattern
''' then chooses the PathPattern of the enabled namer that covers a path. IsInLibrary,
''' CanRemoveItem, ResolveFolderIn and BuildView pass that pattern, which may be Nothing, on to the
''' pattern or to TrackFileNamer helpers. Array order matters throughout: the first enabled match
''' wins, and entry 0 acts as the shared default.
''' </summary>
Friend NotInheritable Class TextEventArgs
    Inherits EventArgs
    Private ReadOnly _text As String
    Public Sub New(ByVal text As String)
        MyBase.New()
        Me._text = text
    End Sub
    Public Overrides Function ToString() As String
        Return Me._text
    End Function
End Class
Friend NotInheritable Class MediaLibraryRegistry
    Public MusicItems() As TrackFileNamer
    Public AudioBookItems() As TrackFileNamer
    Public VideoItems() As TrackFileNamer
    ''' <summary>
    ''' Other kinds get a fresh empty array, so the callers' loops run zero times. The three arrays
    ''' are returned as they are, so they must be assigned before a lookup reads Length.
    ''' </summary>
    Public Function GetItemsForKind(ByVal kind As MediaKind) As TrackFileNamer()
        Select Case kind
            Case MediaKind.Music : Return Me.MusicItems
            Case MediaKind.AudioBook : Return Me.AudioBookItems
            Case MediaKind.Video : Return Me.VideoItems
            Case Else : Return New TrackFileNamer() {}
        End Select
    End Function
    ''' <summary>
    ''' A Nothing file matches the first enabled namer outright. Otherwise the first enabled namer
    ''' whose TagProvider covers the path wins, and FolderPath.Empty means nothing matched.
    ''' </summary>
    Public Function FindPlaybackFolder(ByVal file As MediaFile, ByVal kind As MediaKind) As FolderPath
        Dim namers As TrackFileNamer()
        Dim index As Integer
        With Me
            namers = .GetItemsForKind(kind)
            For index = 0 To namers.Length - 1
                If namers(index).IsEnabled Then
                    If file Is Nothing OrElse namers(index).TagProvider.IsUnderPathString(file.Path) Then Return namers(index).DefaultTags.Folder
                End If
            Next
        End With
        Return FolderPath.Empty
    End Function
    Public Function HasItems(ByVal kind As MediaKind) As Boolean
        Dim namers As TrackFileNamer()
        Dim index As Integer
        With Me
            namers = .GetItemsForKind(kind)
            For index = 0 To namers.Length - 1
                If namers(index).IsEnabled Then Return True
            Next
        End With
        Return False
    End Function
    Public Function IsInLibrary(ByVal file As MediaFile, ByVal kind As MediaKind) As Boolean
        Dim pattern As PathPattern = Me.FindPattern(file.Path, kind)
        Return pattern IsNot Nothing AndAlso pattern.__na4c94cd36cbec4b4799fe66b(file, file.IsCueBacked)
    End Function
    Public Function CanRemoveItem(ByVal file As MediaFile, ByVal kind As MediaKind) As Boolean
        If Not file.IsPlayable Then Return False
        Dim pattern As PathPattern = Me.FindPattern(file.Path, kind)
        Return TrackFileNamer.NeedsRename(file, pattern)
    End Function
    Public Function ResolveFolder(ByVal file As MediaFile, ByVal kind As MediaKind, ByVal allowExisting As Boolean) As FilePath2
        Return Me.ResolveFolderIn(file, file.Path, kind, allowExisting)
    End Function
    Public Function ResolveFolderIn(ByVal file As MediaFile, ByVal filePath As FilePath2, ByVal kind As MediaKind, ByVal allowExisting As Boolean) As FilePath2
        Dim pattern As PathPattern = Me.FindPattern(filePath, kind)
        ' AndAlso binds tighter than OrElse, so the path stays unchanged when there is no pattern,
        ' or when the pattern has both an empty folder and no nodes.
        If pattern Is Nothing OrElse pattern.Folder.IsEmpty AndAlso pattern.Nodes.Length = 0 Then
            Return file.Path
        Else
            Return TrackFileNamer.ResolveFreeName(file, pattern, allowExisting)
        End If
    End Function
    ''' <summary>
    ''' The first pass prefers a namer whose target folder already holds the file. The second pass
    ''' matches by TagProvider and redirects to namer 0 when the match is namer 0 itself, or when it
    ''' shares namer 0's folder while namer 0 is enabled. For example, if namers 0 and 2 both target
    ''' F and the file lies only under namer 2's provider, namers(0).DefaultTags is returned.
    ''' </summary>
    Private Function FindPattern(ByVal filePath As FilePath2, ByVal kind As MediaKind) As PathPattern
        Dim namers As TrackFileNamer() = Me.GetItemsForKind(kind)
        Dim index As Integer
        For index = 0 To namers.Length - 1
            If namers(index).IsEnabled AndAlso namers(index).DefaultTags.Folder.IsUnderPathString(filePath) Then Return namers(index).DefaultTags
        Next
        For index = 0 To namers.Length - 1
            If namers(index).IsEnabled AndAlso namers(index).TagProvider.IsUnderPathString(filePath) Then
                If index = 0 OrElse namers(0).IsEnabled AndAlso namers(index).DefaultTags.Folder = namers(0).DefaultTags.Folder Then
                    Return namers(0).DefaultTags
                Else
                    Return namers(index).DefaultTags
                End If
            End If
        Next
        Return Nothing
    End Function
    Public Function BuildView(ByVal file As MediaFile, ByVal kind As MediaKind) As StationDraft
        Return TrackFileNamer.BuildWriteResult(file, kind, Me.FindPattern(file.Path, kind), False)
    End Function
End Class
