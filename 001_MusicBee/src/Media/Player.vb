' Holds the player's whole playback state as Shared members, so one set of streams, files, flags,
' timers and events exists per application domain and every caller sees the same values.
' Notifications go out through Shared events, which callers subscribe to at class level rather
' than on an instance. Threads coordinate through the lock objects and the two ManualResetEvent
' fields. As a Friend class, none of it is reachable from outside the assembly.
Imports MusicBee.Media
Imports System.Threading
Imports GenreClean
Imports Bass
Imports MusicBee.Interfaces
Imports MusicBee.Enumerations
Namespace Media
Partial Friend Class Player
    ''' <summary>
    ''' Shared events keep their handlers referenced until they are removed, so a subscriber that
    ''' goes away must detach or it stays alive and keeps being called.
    ''' </summary>
    Public Shared Event [Error] As ErrorEventHandler
    Public Shared Event BufferingStart As BufferingStartEventHandler
    Public Shared Event BufferingEnd As BufferingEndEventHandler
    Public Shared Event PlayPending As PlayPendingEventHandler
    Public Shared Event PlayStarted As PlayStartedEventHandler
    Public Shared Event PlayStoppedAfterCurrent As PlayStoppedAfterCurrentEventHandler
    Public Shared Event PlayStateChanged As PlayStateChangedEventHandler
    Public Shared Event StopAfterCurrentChanged As StopAfterCurrentChangedEventHandler
    Public Shared Event PositionChanged As PositionChangedEventHandler
    Public Shared Event FftDataChanged As FftDataChangedEventHandler
    Public Shared Event NextTrackTrigger As NextTrackTriggerEventHandler
    Public Shared Event StreamMetadataChanging As StreamMetadataChangingEventHandler
    Public Shared Event StreamMetadataChanged As StreamMetadataChangedEventHandler
    Public Shared Event StreamClosed As StreamClosedEventHandler
    Public Shared Event VolumeMuteChanged As VolumeMuteChangedEventHandler
    Public Shared Event VolumeLevelChanged As VolumeLevelChangedEventHandler
    Public Shared Event EqualiserEnableChanged As EqualiserEnableChangedEventHandler
    Public Shared Event ReplayGainModeChanged As ReplayGainModeChangedEventHandler

    ''' <summary>
    ''' These flags are plain Shared fields with no lock of their own, so threads that read or write
    ''' them together must agree on one of the lock objects declared below.
    ''' </summary>
    Public Shared IsInitialised As Boolean
    Public Shared InitialisationException As PlayerException
    Public Shared IsSuspended As Boolean
    Public Shared SuspendWhileNotPlaying As Boolean
    Public Shared IsNextTrackLoading As Boolean
    Public Shared OutputUpnpDeviceReady As Boolean
    Public Shared ActiveOutputDevices As List(Of OutputDevice)
    Public Shared PriorActiveDevices As List(Of OutputDevice)
    Public Shared PriorOutputApi As DeviceOutputApi
    Public Shared ManualEqualiser As EqualiserSettings
    Public Shared Tempo As Single
    Public Shared SupportedPlaylistExtensions As String()
    Public Shared PlayState As PlayState

    Public Shared StopPosition As TimePoint
    Private Shared supportedFileExtensionValues, supportedPluginExtensionValues As String()
    Private Shared autoShutdownFadeStartTicks As Long
    Private Shared autoFadeTimer As System.Threading.Timer
    ''' <summary>
    ''' The two periods are separate constants with the same value, 75, so either can be changed
    ''' without affecting the other.
    ''' </summary>
    Private Const timerTickPeriod As Integer = 75
    Private Const fftCaptureTickPeriod As Integer = 75
    Private Shared parentWindowHandle As IntPtr

    Private Shared asioOutputHandler As BassAsio.BassAsioHandler
    Private Shared asioOutputChannelCount As Integer

    Private Shared httpUserAgent, httpProxy As IntPtr
    Private Shared httpSession As New MusicBee.Net.HttpSession
    Private Shared playerThread As Thread
    Private Shared captureFftTimer As System.Threading.Timer
    Private Shared rawFftData As Single()

    Private Shared originalMusicFile, pendingMusicFile As MediaFile

    Private Shared currentRadioStation As MediaFile
    Private Shared currentMusicFile, loadingMusicFile As MediaFile

    Private Shared currentEqualiser As EqualiserSettings
    Private Shared currentStream, fadeoutStream As SoundStream
    Private Shared pendingMusicFileQueued As Boolean
    Private Shared pendingStream As SoundStream
    Private Shared pendingStreamLock As New Object

    Private Shared currentStreamedPlaylistUrl As Url
    Private Shared currentStreamedPlaylist As List(Of MediaFile)
    Private Shared currentStreamedPlaylistIndex As Integer

    ''' <summary>
    ''' Both ManualResetEvent fields start signalled (True), so WaitOne returns at once until some
    ''' code calls Reset. Because the fields are ReadOnly, their instances are never replaced, and
    ''' waiters and signallers always share one handle.
    ''' </summary>
    Private Shared ReadOnly pendingPlayWait As New ManualResetEvent(True)
    ''' <summary>
    ''' ReadOnly fixes only the dictionary reference, so entries can still be added and removed.
    ''' Calling Add with a key that is already present throws ArgumentException.
    ''' </summary>
    Private Shared ReadOnly streamResources As New Dictionary(Of Integer, Object)
    ''' <summary>
    ''' Because these lock objects are ReadOnly and cannot be swapped out, every SyncLock on one of
    ''' them contends on the same instance.
    ''' </summary>
    Private Shared ReadOnly playerStateLock As New Object
    Private Shared ReadOnly waitForPlaySignal As New ManualResetEvent(True)
    Private Shared stopFailed As Boolean
    Private Shared isStopAtEndOfTrackUpnp As Boolean
    Private Shared nextTrackLoader As Thread
    Private Shared openStreamChannels As New List(Of Integer)
    Private Shared accumulatedPlayTime As Integer
    Private Shared playStartTime, pauseStartTime As Date
    Private Shared playPositionCallback, streamEventCallback, streamFreeCallback As SYNCPROC
    Private Shared httpStreamTagBlock As BassTags.TAG_INFO
    Private Shared bufferingInProgress As Boolean
    ''' <summary>
    ''' A semicolon-separated list of six lower-case extensions, each with its leading dot, so any
    ''' match against it must include the dot and deal with letter case.
    ''' </summary>
    Private Const aacFilenameExtensions As String = ".m4a;.m4b;.acc;.m4v;.mp4;.mp2"
    Private Shared upnpPreLoadTriggerMs As Integer
    Private Shared upnpCrossFadeTriggerMs As Integer
    Private Shared upnpStreamEndTriggerMs As Integer
    Private Shared lastException As System.Exception
    Private Shared forceJumpPosition As Long
    Private Shared metadataChangedTimer As System.Threading.Timer
    Private Shared playPositionTimer As System.Threading.Timer
    Private Shared ReadOnly playStartLock As New Object
    Private Const initialiseDeviceFailMessage As String = "Unable to initialise sound device"
    Private Shared defaultArrangement As SpeakerLocation()
    Private Shared fftBuffer As Single()
End Class
End Namespace
