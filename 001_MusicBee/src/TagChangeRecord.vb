' Records one track's tag change: the edited track, a clone of the library's stored copy taken at
' construction, and the owning selection. It also holds the changed tags and other extra data.
' GetTrackerIndex turns the selection into an index, or -1 when there is none. UndoHistory uses
' that index to pick the undo group a snapshot belongs to.
Imports MusicBee.Media

Friend Structure TagChangeRecord
    Public _tracker As TrackSelection
    Public _savedTrack As MediaFile
    Public _currentTrack As MediaFile
    Public _isModified As Boolean
    Public _isLocked As Boolean
    Public _changedTags As TagCode()
    Public _selections As List(Of SelectionItem)
    Public _report As TagFormats
    Public _fields As List(Of PictureInfo)
    Public _wasApplied As Boolean
    Public _hasTracker As Boolean

    Public Sub New(track As MediaFile, Optional tracker As TrackSelection = Nothing)
        _tracker = tracker
        _hasTracker = Not (GetTrackerIndex() = -1)
        Dim savedTrack As MediaFile = Nothing
        ' The stored copy is cloned so later edits to the library object leave it unchanged. A
        ' track missing from the library leaves _savedTrack as Nothing.
        If TrackLibrary.TryGetTrack(track.Path, savedTrack) Then
            _savedTrack = savedTrack.Clone()
        End If
        _currentTrack = track
    End Sub

    Public Sub New(track As MediaFile, fields As List(Of PictureInfo), Optional tracker As TrackSelection = Nothing)
        Me.New(track, tracker)
        _fields = fields
    End Sub

    Public Function GetTrackerIndex() As Integer
        If _tracker IsNot Nothing Then
            Return _tracker.RootIndex
        End If
        Return -1
    End Function

    Public Function ContainsAllChangedTags(tags As TagCode()) As Boolean
        ' True only when every changed tag appears in tags. A null or empty list gives False. For
        ' example, changed {A, B} checked against {A} gives False.
        If _changedTags IsNot Nothing AndAlso _changedTags.Length > 0 Then
            For index As Integer = 0 To _changedTags.Length - 1
                If Array.IndexOf(tags, _changedTags(index)) = -1 Then
                    Return False
                End If
            Next
            Return True
        Else
            Return False
        End If
    End Function
End Structure
