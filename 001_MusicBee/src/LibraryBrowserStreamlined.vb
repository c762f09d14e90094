' Keeps artwork references for a picture type and interns their folder paths, alongside two small
' data holders. Each ArtworkLink stores only an integer index into a shared, lock-guarded path
' table, so many links to the same folder share one FilePath2 entry. SetPath fills that table, and
' GetPath, GetPathFor and MatchesLink read it back. SortKey bundles an index, flag bits, a match
' kind and a priority, and ConfirmCloseArgs carries a reason code with a cancellable close
' request.
Imports System.ComponentModel

Friend Structure ArtworkLink

    Public Holder As PictureType
    Public EmbedMode As ArtworkSource2
    Public FileName As String
    ''' <summary>
    ''' 1-based slot in _paths, where 0 means no path, so a link built without a path reports
    ''' FilePath2.Empty.
    ''' </summary>
    Private _pathIndex As Integer
    Private Shared _paths As FilePath2()
    ''' <summary>
    ''' Maps a path string to its 1-based index, with keys compared ordinally and ignoring case, so
    ''' paths that differ only in letter case share one index.
    ''' </summary>
    Private Shared ReadOnly _pathIndexes As New Dictionary(Of String, Integer)(1597, StringComparer.OrdinalIgnoreCase)
    Private Shared _pathCount As Integer = 0 'the very last index (not length) of the paths array

    Public Sub New(pictureType As PictureType)
        Me.Holder = pictureType
        Me.EmbedMode = ArtworkSource2.EmbedInFile
    End Sub

    Public Sub New(pictureType As PictureType, name As String, mode As ArtworkSource2, path As FilePath2)
        Me.Holder = pictureType
        Me.FileName = name
        Me.EmbedMode = mode
        Me.SetPath(path)
    End Sub

    Public Function GetPathIndex() As Integer
        Return Me._pathIndex
    End Function

    Public Function GetPath() As FilePath2
        If Me._pathIndex = 0 Then
            Return FilePath2.Empty
        Else
            Return _paths(Me._pathIndex - 1)
        End If
    End Function

    ''' <summary>
    ''' Interns the path under the lock: a path already seen reuses its index, and a new one is
    ''' appended and numbered with _pathCount after the increment.
    ''' </summary>
    Public Sub SetPath(path As FilePath2)
        If path.IsEmpty() Then
            Me._pathIndex = 0
        Else
            SyncLock _pathIndexes
                If Not _pathIndexes.TryGetValue(CStr(path), Me._pathIndex) Then
                    ' Grows the table in blocks of 2048. At count 0 it becomes 2048 slots, and
                    ' once the count reaches 2048 it becomes 4096 before the 2049th path goes into
                    ' slot 2048.
                    If _pathCount Mod 2048 = 0 Then
                        Array.Resize(_paths, _pathCount + 2048)
                    End If

                    _pathCount += 1
                    _pathIndexes.Add(CStr(path), _pathCount)
                    Me._pathIndex = _pathCount

                    _paths(_pathCount - 1) = path
                End If
            End SyncLock
        End If
    End Sub

    Public Function IsEmbeddedInFile() As Boolean
        Return (Me.EmbedMode And ArtworkSource2.EmbedInFile) = ArtworkSource2.EmbedInFile
    End Function

    Public Function HasEmbedding() As Boolean
        Return Me.EmbedMode > 1 AndAlso Me.EmbedMode <> ArtworkSource2.PossibleEmbeddedInFile
    End Function

    ''' <summary>
    ''' A mode of 0 accepts any source. The organised-copy and folder-thumb flags match whatever the
    ''' path, while the source-link flag also needs the path's directory to lie under the stored
    ''' path.
    ''' </summary>
    Public Function MatchesLink(path As FilePath2, mode As ArtworkSource2) As Boolean
        'first check if artwork is being imported from the source of the requested type 
        If (mode = 0 OrElse mode = ArtworkSource2.LinkToOrganisedCopy) AndAlso
            (Me.EmbedMode And ArtworkSource2.LinkToOrganisedCopy) = ArtworkSource2.LinkToOrganisedCopy Then Return True
        If (mode = 0 OrElse mode = ArtworkSource2.FolderThumb) AndAlso
            (Me.EmbedMode And ArtworkSource2.FolderThumb) = ArtworkSource2.FolderThumb Then Return True
        If mode = 0 OrElse mode = ArtworkSource2.LinkToSource Then
            Return (Me.EmbedMode And ArtworkSource2.LinkToSource) = ArtworkSource2.LinkToSource AndAlso
                path.GetDirectory().IsUnderPathString(GetPath())
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' For the two link flags a stored path wins when present. Otherwise the folder-thumb flag
    ''' falls back to the folder image for the given file, and any other case yields an empty path.
    ''' </summary>
    Public Function GetPathFor(file As MediaFile) As FilePath2
        If (Me.EmbedMode And (ArtworkSource2.LinkToOrganisedCopy Or ArtworkSource2.LinkToSource)) <> 0 Then
            If Not GetPath().IsEmpty() Then Return GetPath()
        End If

        If (Me.EmbedMode And ArtworkSource2.FolderThumb) <> 0 Then
            Return TempFiles.GetFolderImage(file)
        End If

        Return FilePath2.Empty
    End Function

    ''' <summary>
    ''' Looks the path up without adding it, returning 0 for a path that was never interned.
    ''' </summary>
    Public Shared Function GetIndexOf(path As FilePath2) As Integer
        Dim index As Integer
        SyncLock _pathIndexes
            Dim found As Integer = 0
            _pathIndexes.TryGetValue(CStr(path), found)
            index = found
        End SyncLock

        Return index
    End Function

End Structure


Friend NotInheritable Class SortKey
    Public Index As Int32
    Public Flags As UInt32
    Public Value As MatchKind
    Public Priority As Int32

    Public Sub New(ByVal position As Integer, ByVal flagBits As UInt32, ByVal kind As MatchKind, ByVal rank As Integer)
        Me.Index = position
        Me.Flags = flagBits
        Me.Value = kind
        Me.Priority = rank
    End Sub
End Class

Friend NotInheritable Class ConfirmCloseArgs
    Inherits CancelEventArgs

    Public ReadOnly Reason As Integer

    Public Sub New(reasonCode As Integer)
        Me.Reason = reasonCode
    End Sub
End Class
