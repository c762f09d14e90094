' Holds the per-instance and class-wide state of PluginHost2, builds an instance from a track
' path, and binds four cdecl functions exported by MusicBeeBass.dll. Because the class is partial,
' every field declared here is visible to all other parts of PluginHost2. The constructor assigns
' only the track path, file path, display name, index and a hash derived from the file name. Each
' instance also creates a background thread bound to ProcessEventQueue, plus a work list with its
' own lock and an auto-reset signal. The Shared fields and their lock are common to all instances.
Imports System.Runtime.InteropServices

Partial Friend NotInheritable Class PluginHost2

#Region "Private Fields"

    Private _currentState As AqgStringEvent

    ''' <summary>
    ''' ReadOnly, so it can only be set in a constructor. The one shown sets it from the file name,
    ''' and the result is always zero or negative.
    ''' </summary>
    Public ReadOnly _pathHash As Integer
    Public _currentTrack As FilePath2

    Public ReadOnly _sourceInfo As SourceInfo
    Public ReadOnly _filePath As String
    Public ReadOnly _displayName As String

    Public CacheEnabled As Boolean = False
    Public _trackIndex As Integer = 0
    Public _warnings As List(Of String)
    Public _resultKind As ResultKind
    Public _lastException As Exception = Nothing
    Public _isCancelled As Boolean
    Public _bufferedCount, _retryCount, _frameCount As Integer

    Public ReadOnly _title, _album, _genre As String

    Public ReadOnly _isStreamed As Boolean

    Private _mixer As ShowHandler
    Private _isDisposed As Boolean = False
    ''' <summary>
    ''' Both ReadOnly flags are fixed at False by their initializers unless a constructor assigns
    ''' them.
    ''' </summary>
    Private ReadOnly _isInitialized As Boolean = False, _isSeekable As Boolean = False
    Private _isRunning As Boolean = False
    Private ReadOnly _isLooping As Boolean
    ''' <summary>
    ''' Starts as IntPtr.Zero, so a zero value here means no native handle has been stored yet.
    ''' </summary>
    Private _streamHandle As IntPtr = IntPtr.Zero
    Private ReadOnly _cueRange As CueRange = Nothing
    Private ReadOnly _endHandle As IntPtr
    Private ReadOnly _bufferPool As BufferPool
    Private ReadOnly _seekController As NativeVoidActionB
    Private ReadOnly _retryPolicy As NativeStringBhrAction
    Private ReadOnly _gainControl As ConfigureNative
    Private ReadOnly _dspChain As DspChain
    Private ReadOnly _bitrateTracker As BitrateTracker
    Private ReadOnly _channelMap As ChannelMap
    Private ReadOnly _decoderState As DecoderState
    Private ReadOnly _dspHandle As IntPtr
    Private ReadOnly _stateMachine As StateMachine
    Private ReadOnly _pendingAction As ManagedCallbacks = Nothing

    Private ReadOnly _lockObject As Object
    ''' <summary>
    ''' Holds MethodInfo handles numbered 01 through 63. Any call made through one of them uses
    ''' MethodInfo.Invoke, which wraps an exception thrown by the target in a
    ''' TargetInvocationException.
    ''' </summary>
    Private ReadOnly _reflectedMethod01 As Reflection.MethodInfo
    Private _reflectedMethod02 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod03, _reflectedMethod04, _reflectedMethod05, _reflectedMethod06 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod07 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod08 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod09, _reflectedMethod10 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod11 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod12, _reflectedMethod13, _reflectedMethod14, _reflectedMethod15 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod16 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod17 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod18, _reflectedMethod19, _reflectedMethod20, _reflectedMethod21, _reflectedMethod22, _reflectedMethod23 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod24 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod25 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod26, _reflectedMethod27, _reflectedMethod28 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod29, _reflectedMethod30, _reflectedMethod31 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod32, _reflectedMethod33 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod34 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod35 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod36 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod37 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod38, _reflectedMethod39 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod40 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod41 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod42 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod43 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod44, _reflectedMethod45, _reflectedMethod46, _reflectedMethod47 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod48 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod49 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod50, _reflectedMethod51, _reflectedMethod52 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod53 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod54 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod55 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod56 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod57 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod58 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod59 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod60 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod61 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod62 As Reflection.MethodInfo
    Private ReadOnly _reflectedMethod63 As Reflection.MethodInfo
    ''' <summary>
    ''' The brackets are needed because Delegate is a Visual Basic keyword. The field holds a
    ''' delegate of any signature.
    ''' </summary>
    Private ReadOnly _threadCallback As [Delegate]

    Private ReadOnly _outputSink As WindowHandleHandler
    Private ReadOnly _isStarted As Boolean = False

    Private _inputBuffer As TextTransform
    Private _inputReader As BufferReader
    Private _outputBuffer As TextTransform
    Private _outputReader As BufferReader
    Private _pendingChunks As List(Of MediaFile)
    Private _pendingCount As Integer
    Private _hasPendingWork As Boolean = False

    Private _groupedValues As Dictionary(Of String, String)
    Private _indexMap As Dictionary(Of String, Integer)

    ''' <summary>
    ''' Keys are compared with PathComparer2.Instance instead of default equality, so two FilePath2
    ''' values that this comparer treats as equal share a single entry. ReadOnly fixes only the
    ''' dictionary reference; its entries can still change.
    ''' </summary>
    Private ReadOnly _cachedItems As New Dictionary(Of FilePath2, MediaFile)(PathComparer2.Instance)
    Private ReadOnly _pendingByTrack As New Dictionary(Of FilePath2, MediaFile)(PathComparer2.Instance)
    Private _currentChunk As MediaFile = Nothing
    Private _hasChanges As Boolean = False

    Private ReadOnly _completedChunks As New List(Of MediaFile)
    Private _pendingTracks As List(Of MediaFile)
    Private _queuedCount As Integer
    Private _listeners As List(Of PlaylistFile)

    Private _listenerCount As Integer

    Private _retiredChunks As List(Of MediaFile)
    Private _retiredCount As Integer
    Private _isCompleted As Boolean
    Private ReadOnly _syncLock As Object = New Object
    ''' <summary>
    ''' Both paths start as FilePath2.Empty rather than Nothing.
    ''' </summary>
    Private _nextTrack As FilePath2 = FilePath2.Empty, _artworkUri As FilePath2 = FilePath2.Empty
    Private _lastError As String = Nothing

    Private ReadOnly _trackQueue As New List(Of FilePath2)
    Private _pathList() As String = Nothing

#End Region

#Region "Audio File Processing - Private Fields"

    ''' <summary>
    ''' Gives the thread a 512 KB stack (524288 bytes). Constructing a Thread does not start it:
    ''' ProcessEventQueue runs only after Start is called, and a Thread can be started only once.
    ''' </summary>
    Private ReadOnly _workerThread As New Threading.Thread(AddressOf ProcessEventQueue, 524288)
    Private ReadOnly _workerLock As Object = New Object
    Private ReadOnly _workItems As New List(Of PanelEntry)
    ''' <summary>
    ''' Created unsignaled. A wait on it blocks until Set is called, and each Set releases a single
    ''' waiter before the event resets itself.
    ''' </summary>
    Private ReadOnly _wakeSignal As New Threading.AutoResetEvent(False)
    ''' <summary>
    ''' Shared, so one copy serves every instance. _activeSlot starts at -1 and both paths start as
    ''' FilePath2.Empty.
    ''' </summary>
    Private Shared _defaultCoverPath As FilePath2 = FilePath2.Empty, _fallbackCoverPath As FilePath2 = FilePath2.Empty, _activeSlot As Integer = -1
    ''' <summary>
    ''' A single lock object for the whole class, separate from the per-instance _workerLock and
    ''' _syncLock.
    ''' </summary>
    Private Shared ReadOnly _staticLock As Object = New Object

#End Region

#Region "Private Static Fields"

    ''' <summary>
    ''' Shared across instances and Nothing until some code assigns it.
    ''' </summary>
    Private Shared _registry As List(Of TrackDescriptor)

#End Region

#Region "Private Fields"

    Private _cacheKey As String
    Private ReadOnly _clock As New NamingTemplate

#End Region

#Region "Dsp Source Events"

#End Region

#Region "Volume Analysis - Private Fields"

    Private _cachedBuffers As Dictionary(Of String, PlaylistEntry())

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Stores the arguments and derives _pathHash. No other field is set here, so the rest keep
    ''' their declared initializers.
    ''' </summary>
    Public Sub New(path As FilePath2, filePath As String, displayName As String, trackIndex As Integer)
        _currentTrack = path
        _filePath = filePath
        ' Hashes only the file name, ignoring case, so "Song.mp3" and "SONG.MP3" yield the same
        ' value. Negating the absolute value maps a hash of 12345 to -12345 and leaves -77 as -77.
        ' If GetHashCode returns Integer.MinValue, Math.Abs throws an OverflowException.
        _pathHash = -Math.Abs(StringComparer.OrdinalIgnoreCase.GetHashCode(path.GetFileName()))
        _displayName = displayName
        _trackIndex = trackIndex
    End Sub

#End Region

#Region "Declares"

    ''' <summary>
    ''' Binds a native cdecl export. If the DLL or the entry point cannot be found, the first call
    ''' raises DllNotFoundException or EntryPointNotFoundException.
    ''' </summary>
    <DllImport("MusicBeeBass.dll", EntryPoint:="DSP_RawPCM_Init", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub DspRawPcmInit(ch As Integer)
    End Sub

    ''' <summary>
    ''' The file name is passed as a null-terminated UTF-16 string. The one-byte return value
    ''' becomes True when it is nonzero.
    ''' </summary>
    <DllImport("MusicBeeBass.dll", EntryPoint:="DSP_RawPCM_Load", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function DspRawPcmLoad(<MarshalAs(UnmanagedType.LPWStr)> file As String, userData As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    ''' <summary>
    ''' Returns the native Integer result without checking it.
    ''' </summary>
    <DllImport("MusicBeeBass.dll", EntryPoint:="DSP_RawPCM_Start", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function DspRawPcmStart(sampleRate As Integer, bitDepth As Integer) As Integer
    End Function

    ''' <summary>
    ''' Takes no arguments and returns nothing, so the caller gets no failure signal from it.
    ''' </summary>
    <DllImport("MusicBeeBass.dll", EntryPoint:="DSP_RawPCM_Stop", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub DspRawPcmStop()
    End Sub

#End Region

End Class
