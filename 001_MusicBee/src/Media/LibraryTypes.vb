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
