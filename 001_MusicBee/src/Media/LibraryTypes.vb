Namespace Media

  ''' <summary>
  ''' How the conditions of a smart playlist query are combined.
  ''' </summary>
  Friend Enum QueryCombineMethod
    All
    Any
  End Enum

  ''' <summary>
  ''' How a nested query joins the conditions around it.
  ''' </summary>
  Friend Enum QueryNestType
    [And]
    [Or]
  End Enum

  ''' <summary>
  ''' Which tracks are kept when a smart playlist is limited in size.
  ''' </summary>
  Friend Enum QueryLimitBy
    Random
    HighestRating
    LowestRating
    MostRecentlyAdded
    LeastRecentlyAdded
    MostRecentlyPlayed
    LeastRecentlyPlayed
    MostOftenPlayed
    LeastOftenPlayed
    ''' <summary>The playlist's own sort order picks the files.</summary>
    SortOrder
  End Enum

  ''' <summary>
  ''' The comparison a smart playlist condition makes between a tag and its value(s).
  ''' </summary>
  Friend Enum QueryComparisonType
    [Is]
    [IsNot]
    IsIn
    IsNotIn
    IsAnyOf
    IsNoneOf
    InSet
    NotInSet
    IsNull
    IsNotNull
    Contains
    DoesNotContain
    StartsWith
    EndsWith
    Similar
    GreaterThan
    GreaterThanEqual
    LessThan
    LessThanEqual
    InRange
    NotInRange
    InTheLast
    NotInTheLast
    MatchesRegEx
    MatchesRegExIgnoreCase
    InTagHierarchy
    IsMultiValue
    LogicalFunction
    MultiplePlaylistsOperatingOnEqualListsOfTracks
    OnANonRepeatingBase
  End Enum

  ''' <summary>
  ''' The state of a download (podcast episode or other web file).
  ''' </summary>
  Friend Enum DownloadState
    Unknown
    Queued
    Requesting
    Sending
    Downloading
    Download
    Paused
    Completed
    Failed
    Deleted
  End Enum

  ''' <summary>
  ''' A tag given by its code and its text.
  ''' </summary>
  Friend Structure TagCodeValuePair
    Public Code As TagCode
    Public Value As String

    Public Sub New(ByVal code As TagCode, ByVal value As String)
      Me.Code = code
      Me.Value = value
    End Sub

    Public Overrides Function ToString() As String
      Return Code.ToString() & "=" & Value
    End Function
  End Structure

  ''' <summary>
  ''' A tag as stored in a file: the name of the field in the file's tag format, the code it maps
  ''' to (TagCode.None where it maps to none) and its text.
  ''' </summary>
  Friend Class TagValuePair
    Public Name As String
    Public Code As TagCode
    ''' <summary>
    ''' The text of the field, or a Picture for a picture field.
    ''' </summary>
    Public Value As Object

    Public Sub New(ByVal name As String, ByVal code As TagCode, ByVal value As Object)
      Me.Name = name
      Me.Code = code
      Me.Value = value
    End Sub

    Public Overrides Function ToString() As String
      Return Name & "=" & CStr(If(TypeOf Value Is String, Value, ""))
    End Function
  End Class

End Namespace

''' <summary>
''' The notifications sent to plug-ins. The numbers cross to the plug-in as integers (the plug-in's
''' NotificationType must use the same ones), so they are written out: PluginStartup is 0.
''' </summary>
Public Enum PluginNotifyType
  PluginStartup = 0
  TrackChanged = 1
  PlayStateChanged = 2
  AutoDjStarted = 3
  AutoDjStopped = 4
  VolumeMuteChanged = 5
  VolumeLevelChanged = 6
  NowPlayingListChanged = 7
  NowPlayingArtworkReady = 8
  NowPlayingLyricsReady = 9
  TagsChanging = 10
  TagsChanged = 11
  RatingChanging = 12
  RatingChanged = 13
  ShutdownStarted = 14
  PlayerRepeatChanged = 15
  PlayerShuffleChanged = 16
  PlayerEqualiserOnOffChanged = 17
  PlayerScrobbleChanged = 18
  ReplayGainChanged = 19
  FileDeleting = 20
  FileDeleted = 21
  ApplicationWindowChanged = 22
  StopAfterCurrentChanged = 23
  FiledAddedToLibrary = 24
  FileAddedToInbox = 25
  SyncCompleted = 26
  DownloadCompleted = 27
  MusicBeeStarted = 28
  PlayingTracksChanged = 29
  PlayingTracksQueueChanged = 30
  NowPlayingListEnded = 31
  TrackChanging = 32
End Enum

''' <summary>
''' The stage the program is at, in order: states compare with &lt; and &gt;=.
''' </summary>
Friend Enum ApplicationState
  Loading
  Startup
  Displayed
  Closing
  ShuttingDown
  ShutdownReady
  Shutdown
End Enum

Namespace Media

  ''' <summary>
  ''' The unit a smart playlist's limit counts in.
  ''' </summary>
  Friend Enum QueryLimitType
    Items
    Albums
    Minutes
    Hours
    Megabytes
    Gigabytes
    Percent
  End Enum

  ''' <summary>
  ''' A part of a file that a cue sheet or chapter list marks: where it starts, its title and
  ''' how long it lasts.
  ''' </summary>
  Friend NotInheritable Class ChapterInfo
    Public ReadOnly StartPosition As TimePoint
    Public ReadOnly Title As String
    Public ReadOnly Duration As Duration

    Public Sub New(ByVal startPosition As TimePoint, ByVal title As String, ByVal duration As Duration)
      Me.StartPosition = startPosition
      Me.Title = title
      Me.Duration = duration
    End Sub
  End Class

  ''' <summary>
  ''' A track of a CD rip with sectors that could not be read without error.
  ''' </summary>
  Friend NotInheritable Class CdStorageTrackError
    Public ReadOnly TrackIndex As Integer
    Public FailedSectorCount As Integer

    Public Sub New(ByVal trackIndex As Integer, ByVal failedSectorCount As Integer)
      Me.TrackIndex = trackIndex
      Me.FailedSectorCount = failedSectorCount
    End Sub
  End Class

  Friend Delegate Sub AssessingFileEventHandler(ByVal url As Url, ByVal scannedCount As Integer, ByVal totalCount As Integer, ByVal newCount As Integer)
  Friend Delegate Sub AssessmentFailedEventHandler(ByVal url As Url, ByVal ex As Exception)
  Friend Delegate Sub ReadFileEventHandler(ByVal url As Url, ByVal index As Integer, ByVal count As Integer)

End Namespace

''' <summary>
''' What the files put on the clipboard are for: to be copied where they are pasted.
''' </summary>
Friend Enum ClipboardAction
  None
  Copy
End Enum

Namespace Media

  ''' <summary>
  ''' A disc went into or out of a CD drive.
  ''' </summary>
  Friend NotInheritable Class CdMediaStatusChangeEventArgs
    Inherits EventArgs

    Public ReadOnly Drive As CdStorage
    Public ReadOnly EventType As CdMediaStatusChangeType

    Public Sub New(ByVal drive As CdStorage, ByVal eventType As CdMediaStatusChangeType)
      Me.Drive = drive
      Me.EventType = eventType
    End Sub
  End Class

End Namespace

Friend Delegate Sub FilesLoadedEventHandler()
Friend Delegate Sub FilesDeletedEventHandler(ByVal files As List(Of Media.MediaFile), ByVal forcePermanentDelete As Boolean)
Friend Delegate Sub DragDropEventHandler(ByVal sender As Object, ByVal e As DragEventArgs)
Friend Delegate Sub ContextMenuBeforeCreateEventHandler(ByVal menu As Controls.CustomContextMenuStrip)
Friend Delegate Sub ContextMenuCreatedEventHandler(ByVal menu As Controls.CustomContextMenuStrip)
Friend Delegate Sub ContextMenuInitialisingEventHandler(ByVal menu As Controls.CustomContextMenuStrip)
Friend Delegate Sub ColumnSortHandlerDelegate()

Namespace Media

  ''' <summary>
  ''' What is known of a picture file the library links to: a hash of its data, its encoding,
  ''' size, dimensions and date, so the picture need not be read again.
  ''' </summary>
  Friend Structure ArtworkPropertiesData
    Public Hash As Integer
    Public Encoding As ImageEncoding
    Public FileSize As Integer
    ''' <summary>
    ''' Width in the high 16 bits, height in the low 16 bits.
    ''' </summary>
    Public PictureDimensionsValue As UInteger
    Public DateModified As Date

    Public Property PictureDimensions As Size
      Get
        Return New Size(CInt(PictureDimensionsValue >> 16), CInt(PictureDimensionsValue And &HFFFFUI))
      End Get
      Set(value As Size)
        PictureDimensionsValue = (CUInt(Math.Min(value.Width, &HFFFF)) << 16) Or CUInt(Math.Min(value.Height, &HFFFF))
      End Set
    End Property
  End Structure

  ''' <summary>
  ''' Orders podcast episodes newest first; episodes of the same date by title when asked.
  ''' </summary>
  Friend NotInheritable Class EpisodeComparer
    Inherits Comparer(Of PodcastEpisode)

    Private ReadOnly byTitleWithinDate As Boolean

    Public Sub New(ByVal byTitleWithinDate As Boolean)
      Me.byTitleWithinDate = byTitleWithinDate
    End Sub

    Public Overrides Function Compare(ByVal episode1 As PodcastEpisode, ByVal episode2 As PodcastEpisode) As Integer
      Dim result As Integer = episode2.EpisodeDate.CompareTo(episode1.EpisodeDate)
      If result = 0 AndAlso byTitleWithinDate Then result = String.Compare(episode1(TagCode.Title), episode2(TagCode.Title), StringComparison.OrdinalIgnoreCase)
      Return result
    End Function
  End Class

End Namespace

''' <summary>
''' The navigator's panels, by the slot their settings are kept in.
''' </summary>
Friend Enum PanelType
  FolderTree = 4
End Enum
