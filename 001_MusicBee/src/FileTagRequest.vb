''' <summary>
''' Carries the data for one tag-writing job on a file: the selection, the original track, source
''' and target paths, a location and an optional replacement track. _tempPath starts empty,
''' _sourceKind Unknown and _isQueued False, and no constructor sets them.
''' </summary>
Friend NotInheritable Class FileTagRequest
    Public ReadOnly _tracker As TrackSelection
    Public ReadOnly _original As MediaFile
    Public _sourcePath As FilePath2
    Public _location As FileLocation
    Public _tempPath As FilePath2 = FilePath2.Empty
    Public _targetPath As FilePath2
    Public _sourceKind As AudioFormat = AudioFormat.Unknown
    Public _replacement As MediaFile
    Public _isQueued As Boolean

    Public Sub New(tracker As TrackSelection, location As FileLocation, sourcePath As FilePath2, original As MediaFile, targetPath As FilePath2, Optional replacement As MediaFile = Nothing)
        _tracker = tracker
        _location = location
        _sourcePath = sourcePath
        _original = original
        _targetPath = targetPath
        _replacement = replacement
    End Sub
End Class
