' Stand-in for the BASS audio engine binding that the player drives (the native engine can't be
' had here: it is a sound device and a set of decoders). Only the members the player calls.
' It reads PCM WAV files itself (format, length, samples for level and spectrum data), and http(s)
' urls of WAV data through the engine's proxy setting (BASS_StreamCreateURL), "plays" by
' advancing each playing channel's position with the clock, with no sound device, and fires the
' position, end, slide and free syncs the player registers. Other formats answer
' BASS_ERROR_FILEFORM; the encoder writes WAV files only (BASS_ENCODE_PCM); CD, ASIO, WASAPI, WMA,
' command-line encoders and Winamp answer with the engine's own "not available" error codes (see
' AddOns.vb).
Imports System.IO
Imports System.Threading
Imports System.Runtime.InteropServices

Partial Public NotInheritable Class Bass

#Region "Enums"
    <Flags>
    Public Enum BASSFlag As Integer
        BASS_DEFAULT = 0
        BASS_SAMPLE_8BITS = 1
        BASS_SAMPLE_MONO = 2
        BASS_SAMPLE_LOOP = 4
        BASS_SAMPLE_SOFTWARE = &H10
        BASS_SAMPLE_FLOAT = &H100
        BASS_CD_C2ERRORS = &H800
        BASS_MIXER_FILTER = &H1000
        BASS_MIXER_BUFFER = &H2000
        BASS_FX_FREESOURCE = &H10000
        BASS_MIXER_END = &H10000
        BASS_STREAM_PRESCAN = &H20000
        BASS_MIXER_PAUSE = &H20000
        BASS_STREAM_AUTOFREE = &H40000
        BASS_STREAM_RESTRATE = &H80000
        BASS_STREAM_BLOCK = &H100000
        BASS_STREAM_DECODE = &H200000
        BASS_MIXER_DOWNMIX = &H400000
        BASS_MIXER_NORAMPIN = &H800000
        BASS_ASYNCFILE = &H40000000
        BASS_UNICODE = &H80000000
    End Enum

    Public Enum BASSError As Integer
        BASS_OK = 0
        BASS_ERROR_MEM = 1
        BASS_ERROR_FILEOPEN = 2
        BASS_ERROR_DRIVER = 3
        BASS_ERROR_HANDLE = 5
        BASS_ERROR_FORMAT = 6
        BASS_ERROR_POSITION = 7
        BASS_ERROR_INIT = 8
        BASS_ERROR_START = 9
        BASS_ERROR_ALREADY = 14
        BASS_ERROR_NOTAUDIO = 17
        BASS_ERROR_NOCHAN = 18
        BASS_ERROR_ILLTYPE = 19
        BASS_ERROR_ILLPARAM = 20
        BASS_ERROR_DEVICE = 23
        BASS_ERROR_NOPLAY = 24
        BASS_ERROR_NOTFILE = 27
        BASS_ERROR_NONET = 32
        BASS_ERROR_CREATE = 33
        BASS_ERROR_NOFX = 34
        BASS_ERROR_NOTAVAIL = 37
        BASS_ERROR_DECODE = 38
        BASS_ERROR_TIMEOUT = 40
        BASS_ERROR_FILEFORM = 41
        BASS_ERROR_SPEAKER = 42
        BASS_ERROR_VERSION = 43
        BASS_ERROR_CODEC = 44
        BASS_ERROR_ENDED = 45
        BASS_ERROR_BUSY = 46
        BASS_ERROR_UNKNOWN = -1
        BASS_ERROR_WMA_LICENSE = 1000
        BASS_ERROR_WMA = 1001
        BASS_ERROR_WMA_CODEC = 1003
        BASS_ERROR_CD_NOCDDA = 1300
        BASS_ERROR_WASAPI = 5000
    End Enum

    Public Enum BASSConfig As Integer
        BASS_CONFIG_BUFFER = 0
        BASS_CONFIG_UPDATEPERIOD = 1
        BASS_CONFIG_GVOL_STREAM = 5
        BASS_CONFIG_CURVE_VOL = 7
        BASS_CONFIG_FLOATDSP = 9
        BASS_CONFIG_NET_TIMEOUT = 11
        BASS_CONFIG_NET_BUFFER = 12
        BASS_CONFIG_NET_PREBUF = 15
        BASS_CONFIG_NET_AGENT = 16
        BASS_CONFIG_NET_PROXY = 17
        BASS_CONFIG_NET_PLAYLIST = 21
        BASS_CONFIG_VERIFY = 23
        BASS_CONFIG_UPDATETHREADS = 24
        BASS_CONFIG_DEV_DEFAULT = 36
        BASS_CONFIG_SRC = 67
        BASS_CONFIG_ASYNCFILE_BUFFER = 45
        BASS_CONFIG_MIXER_BUFFER = &H10601
        BASS_CONFIG_CD_RETRY = &H10201
        BASS_CONFIG_CD_AUTOSPEED = &H10202
        BASS_CONFIG_CD_SKIPERROR = &H10203
    End Enum

    <Flags>
    Public Enum BASSSync As Integer
        BASS_SYNC_POS = 0
        BASS_SYNC_END = 2
        BASS_SYNC_META = 4
        BASS_SYNC_SLIDE = 5
        BASS_SYNC_STALL = 6
        BASS_SYNC_FREE = 8
        BASS_SYNC_OGG_CHANGE = 12
        BASS_SYNC_WMA_CHANGE = &H10100
        BASS_SYNC_WMA_META = &H10101
        BASS_SYNC_MIXTIME = &H40000000
        BASS_SYNC_ONETIME = &H80000000
    End Enum

    Public Enum BASSAttribute As Integer
        BASS_ATTRIB_FREQ = 1
        BASS_ATTRIB_VOL = 2
        BASS_ATTRIB_PAN = 3
        BASS_ATTRIB_TEMPO = &H10000
    End Enum

    <Flags>
    Public Enum BASSData As Integer
        BASS_DATA_AVAILABLE = 0
        BASS_DATA_FFT256 = &H80000000
        BASS_DATA_FFT512 = &H80000001
        BASS_DATA_FFT1024 = &H80000002
        BASS_DATA_FFT2048 = &H80000003
        BASS_DATA_FFT4096 = &H80000004
        BASS_DATA_FFT8192 = &H80000005
        BASS_DATA_FFT_INDIVIDUAL = &H10
        BASS_DATA_FLOAT = &H40000000
        BASS_LEVEL_MONO = 1
        BASS_LEVEL_STEREO = 2
        BASS_LEVEL_RMS = 4
    End Enum

    Public Enum BASSActive As Integer
        BASS_ACTIVE_STOPPED = 0
        BASS_ACTIVE_PLAYING = 1
        BASS_ACTIVE_STALLED = 2
        BASS_ACTIVE_PAUSED = 3
    End Enum

    Public Enum BASSChannelType As Integer
        BASS_CTYPE_UNKNOWN = 0
        BASS_CTYPE_STREAM = &H10000
        BASS_CTYPE_STREAM_OGG = &H10002
        BASS_CTYPE_STREAM_MP3 = &H10005
        BASS_CTYPE_STREAM_CD = &H10200
        BASS_CTYPE_STREAM_WMA = &H10300
        BASS_CTYPE_STREAM_MIXER = &H10800
        BASS_CTYPE_STREAM_FLAC = &H10900
        BASS_CTYPE_STREAM_AAC = &H10B00
        BASS_CTYPE_STREAM_MP4 = &H10B01
        BASS_CTYPE_STREAM_ALAC = &H10E00
        BASS_CTYPE_STREAM_OPUS = &H11200
        BASS_CTYPE_STREAM_WAV_PCM = &H50001
        BASS_CTYPE_STREAM_WAV_FLOAT = &H50003
    End Enum

    Public Enum BASSInit As Integer
        BASS_DEVICE_DEFAULT = 0
    End Enum

    Public Enum BASSMode As Integer
        BASS_POS_BYTES = 0
        BASS_FILEPOS_CURRENT = 0
        BASS_FILEPOS_END = 2
        BASS_FILEPOS_START = 3
        BASS_FILEPOS_SIZE = 8
    End Enum

    Public Enum BASSFXType As Integer
        BASS_FX_BFX_VOLUME = &H10003
        BASS_FX_BFX_PEAKEQ = &H10004
        BASS_FX_BFX_DAMP = &H10008
        BASS_FX_BFX_COMPRESSOR = &H1000A
    End Enum

    Public Enum BASSTag As Integer
        BASS_TAG_WMA_CODEC = 10
    End Enum
#End Region

#Region "Delegates and structures"
    Public Delegate Sub SYNCPROC(handle As Integer, channel As Integer, data As Integer, user As IntPtr)
    Public Delegate Sub FILECLOSEPROC(user As IntPtr)
    Public Delegate Function FILELENPROC(user As IntPtr) As Long
    Public Delegate Function FILEREADPROC(buffer As IntPtr, length As Integer, user As IntPtr) As Integer
    Public Delegate Function FILESEEKPROC(offset As Long, user As IntPtr) As Boolean

    Public Class BASS_FILEPROCS
        Public close As FILECLOSEPROC
        Public length As FILELENPROC
        Public read As FILEREADPROC
        Public seek As FILESEEKPROC
        Public Sub New(closeCallback As FILECLOSEPROC, lengthCallback As FILELENPROC, readCallback As FILEREADPROC, seekCallback As FILESEEKPROC)
            close = closeCallback
            length = lengthCallback
            read = readCallback
            seek = seekCallback
        End Sub
    End Class

    Public Class BASS_CHANNELINFO
        Public freq As Integer
        Public chans As Integer
        Public flags As BASSFlag
        Public [ctype] As BASSChannelType
        Public origres As Integer
        Public plugin As Integer
        Public sample As Integer
        Public filename As String
        Public ReadOnly Property Is32bit As Boolean
            Get
                Return (flags And BASSFlag.BASS_SAMPLE_FLOAT) <> 0
            End Get
        End Property
        Public ReadOnly Property IsDecodingChannel As Boolean
            Get
                Return (flags And BASSFlag.BASS_STREAM_DECODE) <> 0
            End Get
        End Property
    End Class

    Public Class BASS_DEVICEINFO
        Public name As String
        Public driver As String
        Public IsEnabled As Boolean = True
        Public IsDefault As Boolean
    End Class

    Public Class WinampPluginInfo
        Public ReadOnly Handle As Integer
        Public ReadOnly Url As String
        Public ReadOnly Name As String
        Public Sub New(handle As Integer, url As String, name As String)
            Me.Handle = handle
            Me.Url = url
            Me.Name = name
        End Sub
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class
#End Region

#Region "Engine state"
    ''' <summary>One decoded stream (a WAV file) or a mixer.</summary>
    Friend Class Channel
        Public Handle As Integer
        Public Flags As BASSFlag
        Public ChannelType As BASSChannelType
        Public Freq, Chans, SourceBits As Integer
        Public IsFloatSource As Boolean
        Public FileName As String
        Public Data As Byte()                ' the WAV data chunk, as stored in the file
        Public DataOffset As Long            ' where the data chunk starts in the file
        Public FileSize As Long
        Public LengthUnknown As Boolean      ' an internet stream sent with no length (a live stream)
        Public Position As Long              ' in output bytes
        Public State As BASSActive = BASSActive.BASS_ACTIVE_STOPPED
        Public IsMixer As Boolean
        Public Mixer As Channel               ' the mixer this source plays through
        Public MixerFlags As BASSFlag
        Public MixerDelaySeconds As Double
        Public Sources As New List(Of Channel)
        Public MixerEnded As Boolean
        Public PlayedSeconds As Double
        Public ReadOnly Syncs As New List(Of Sync)
        Public ReadOnly Attributes As New Dictionary(Of BASSAttribute, Single) From {{BASSAttribute.BASS_ATTRIB_VOL, 1.0F}, {BASSAttribute.BASS_ATTRIB_PAN, 0.0F}}
        Public ReadOnly Slides As New Dictionary(Of BASSAttribute, Slide)
        Public ReadOnly Effects As New Dictionary(Of Integer, Object)
        Public FileProcs As BASS_FILEPROCS     ' a stream read through the caller's callbacks
        Public FileProcsUser As IntPtr
        Public Encoder As PcmEncoder           ' writes what the channel hands out (BassEnc)

        ''' <summary>Bytes per sample as the channel hands them out: 4 with BASS_SAMPLE_FLOAT, else 2 (1 for 8-bit sources).</summary>
        Public ReadOnly Property OutputSampleBytes As Integer
            Get
                If (Flags And BASSFlag.BASS_SAMPLE_FLOAT) <> 0 Then Return 4
                If SourceBits = 8 Then Return 1
                Return 2
            End Get
        End Property

        Public ReadOnly Property BytesPerSecond As Double
            Get
                Return CDbl(Freq) * Chans * OutputSampleBytes
            End Get
        End Property

        Public ReadOnly Property FrameCount As Long
            Get
                If Data Is Nothing Then Return 0
                Return Data.Length \ (Chans * (SourceBits \ 8))
            End Get
        End Property

        Public ReadOnly Property Length As Long
            Get
                Return FrameCount * Chans * OutputSampleBytes
            End Get
        End Property

        ''' <summary>Sample of frame f, channel c, scaled to -1..1.</summary>
        Public Function Sample(frame As Long, chan As Integer) As Single
            Dim bytes As Integer = SourceBits \ 8
            Dim i As Long = (frame * Chans + chan) * bytes
            If i < 0 OrElse i + bytes > Data.Length Then Return 0
            If IsFloatSource Then
                If bytes = 4 Then Return BitConverter.ToSingle(Data, CInt(i))
                Return CSng(BitConverter.ToDouble(Data, CInt(i)))
            End If
            Select Case bytes
                Case 1 : Return (CInt(Data(CInt(i))) - 128) / 128.0F
                Case 2 : Return BitConverter.ToInt16(Data, CInt(i)) / 32768.0F
                Case 3 : Return ((CInt(Data(CInt(i + 2))) << 24 Or CInt(Data(CInt(i + 1))) << 16 Or CInt(Data(CInt(i))) << 8) >> 8) / 8388608.0F
                Case Else : Return BitConverter.ToInt32(Data, CInt(i)) / 2147483648.0F
            End Select
        End Function
    End Class

    ''' <summary>A WAV (or headerless PCM) file that a channel's decoded samples are written to.</summary>
    Friend Class PcmEncoder
        Public ReadOnly Handle As Integer
        Private ReadOnly file As FileStream
        Private ReadOnly sampleBytes As Integer
        Private ReadOnly hasHeader As Boolean

        Public Sub New(handle As Integer, ch As Channel, fileName As String, sampleBytes As Integer, hasHeader As Boolean)
            Me.Handle = handle
            Me.sampleBytes = sampleBytes
            Me.hasHeader = hasHeader
            file = New FileStream(fileName, FileMode.Create, FileAccess.Write)
            If Not hasHeader Then Return
            Dim w As New BinaryWriter(file)
            w.Write(Text.Encoding.ASCII.GetBytes("RIFF")) : w.Write(0) : w.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(ch.Chans)) : w.Write(ch.Freq) : w.Write(ch.Freq * ch.Chans * sampleBytes)
            w.Write(CShort(ch.Chans * sampleBytes)) : w.Write(CShort(sampleBytes * 8))
            w.Write(Text.Encoding.ASCII.GetBytes("data")) : w.Write(0)
            w.Flush()
        End Sub

        ''' <summary>One sample, -1..1, as a little-endian integer of the encoder's size.</summary>
        Public Sub Write(v As Single)
            Dim full As Integer = 1 << (sampleBytes * 8 - 1)
            Dim value As Integer = CInt(Math.Max(-full, Math.Min(full - 1, Math.Round(v * full))))
            For b As Integer = 0 To sampleBytes - 1
                file.WriteByte(CByte((value >> (8 * b)) And &HFF))
            Next
        End Sub

        ''' <summary>Puts the sizes into the header and closes the file.</summary>
        Public Sub Close()
            If hasHeader Then
                Dim w As New BinaryWriter(file)
                file.Position = 4 : w.Write(CInt(file.Length - 8))
                file.Position = 40 : w.Write(CInt(file.Length - 44))
                w.Flush()
            End If
            file.Dispose()
        End Sub
    End Class

    Friend Class Sync
        Public Handle As Integer
        Public Type As BASSSync
        Public Param As Long
        Public Proc As SYNCPROC
        Public User As IntPtr
        Public ReadOnly Property Kind As BASSSync
            Get
                Return Type And Not (BASSSync.BASS_SYNC_MIXTIME Or BASSSync.BASS_SYNC_ONETIME)
            End Get
        End Property
    End Class

    Friend Class Slide
        Public FromValue, ToValue As Single
        Public StartTicks, DurationMs As Long
    End Class

    Private Structure PendingSync
        Public Sync As Sync
        Public Channel As Integer
        Public Data As Integer
    End Structure

    Private Shared ReadOnly engineLock As New Object
    Private Shared ReadOnly channels As New Dictionary(Of Integer, Channel)
    Private Shared ReadOnly config As New Dictionary(Of BASSConfig, Integer) From {{BASSConfig.BASS_CONFIG_BUFFER, 500}, {BASSConfig.BASS_CONFIG_UPDATEPERIOD, 100}, {BASSConfig.BASS_CONFIG_GVOL_STREAM, 10000}}
    Private Shared nextHandle As Integer = &H10000
    Private Shared initialisedDevice As Integer = -1
    Private Shared clockThread As Thread
    Private Shared ReadOnly clock As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
    Private Shared lastTickMs As Long
    <ThreadStatic> Private Shared lastError As BASSError
    Private Const clockPeriodMs As Integer = 10

    Private Shared Function Fail(code As BASSError) As Integer
        lastError = code
        Return 0
    End Function

    Private Shared Function Ok() As Boolean
        lastError = BASSError.BASS_OK
        Return True
    End Function

    Private Shared Function NewHandle() As Integer
        nextHandle += 1
        Return nextHandle
    End Function

    Private Shared Function GetChannel(handle As Integer) As Channel
        Dim ch As Channel = Nothing
        If Not channels.TryGetValue(handle, ch) Then lastError = BASSError.BASS_ERROR_HANDLE
        Return ch
    End Function
#End Region

#Region "Setup"
    Public Shared Function Load() As Boolean
        Return True
    End Function

    Public Shared ReadOnly Property IsAacPluginInstalled As Boolean
        Get
            Return False
        End Get
    End Property

    Public Shared Function BASS_Init(device As Integer, freq As Integer, flags As BASSInit, win As IntPtr, clsid As IntPtr) As Boolean
        SyncLock engineLock
            ' The freq, flags, win and clsid arguments are ignored here; the real engine uses freq
            ' as the output sample rate.
            If device < -1 OrElse device >= BASS_GetDeviceCount() Then Return Fail(BASSError.BASS_ERROR_DEVICE) <> 0
            If initialisedDevice <> -1 Then Return Fail(BASSError.BASS_ERROR_ALREADY) <> 0
            initialisedDevice = If(device = -1, 1, device)
            StartClock()
            Return Ok()
        End SyncLock
    End Function

    Public Shared Function BASS_Free() As Boolean
        Dim openHandles As List(Of Integer)
        SyncLock engineLock
            If initialisedDevice = -1 Then Return Fail(BASSError.BASS_ERROR_INIT) <> 0
            initialisedDevice = -1
            openHandles = channels.Keys.ToList()
        End SyncLock
        For Each h In openHandles
            BASS_StreamFree(h)
        Next
        Return Ok()
    End Function

    ''' <summary>0 is "No sound", 1 the default device, 2 the clock device that stands in for a sound card.</summary>
    Public Shared Function BASS_GetDeviceCount() As Integer
        Return 3
    End Function

    Public Shared Function BASS_GetDeviceInfo(device As Integer) As BASS_DEVICEINFO
        Select Case device
            Case 0 : Return New BASS_DEVICEINFO With {.name = "No sound", .driver = ""}
            Case 1 : Return New BASS_DEVICEINFO With {.name = "Default", .driver = "", .IsDefault = True}
            Case 2 : Return New BASS_DEVICEINFO With {.name = "Clock output (no sound device)", .driver = "clock"}
        End Select
        lastError = BASSError.BASS_ERROR_DEVICE
        Return Nothing
    End Function

    Public Shared Function BASS_SetConfig([option] As BASSConfig, newValue As Integer) As Boolean
        SyncLock engineLock
            config([option]) = newValue
        End SyncLock
        Return Ok()
    End Function

    Public Shared Function BASS_SetConfig([option] As BASSConfig, newValue As Boolean) As Boolean
        Return BASS_SetConfig([option], If(newValue, 1, 0))
    End Function

    Public Shared Function BASS_SetConfigPtr([option] As BASSConfig, newValue As IntPtr) As Boolean
        ' Only BASS_CONFIG_NET_PROXY is kept. Any other pointer option is dropped, yet the call
        ' still reports success, so a value set this way (an agent string, for one) reads back as
        ' nothing.
        If [option] = BASSConfig.BASS_CONFIG_NET_PROXY Then netProxy = If(newValue = IntPtr.Zero, Nothing, Marshal.PtrToStringAnsi(newValue))
        Return Ok()
    End Function

    Public Shared Function BASS_GetConfig([option] As BASSConfig) As Integer
        SyncLock engineLock
            Dim value As Integer
            If config.TryGetValue([option], value) Then Return value
            Return 0
        End SyncLock
    End Function

    Public Shared Function BASS_GetVolume() As Single
        ' Always 1 here, whatever the device's volume; the real engine returns the output device's
        ' current level.
        Return 1.0F
    End Function

    Public Shared Function BASS_ErrorGetCode() As BASSError
        Return lastError
    End Function

    ''' <summary>Add-on decoders are not to be had here.</summary>
    Public Shared Function BASS_PluginLoad(file As String) As Integer
        ' Always fails with BASS_ERROR_FILEOPEN here, for any file, where the real engine loads
        ' the add-on and returns its handle.
        Return Fail(BASSError.BASS_ERROR_FILEOPEN)
    End Function
#End Region

#Region "Streams"
    Public Shared Function BASS_StreamCreateFile(file As String, flags As BASSFlag) As Integer
        Dim bytes As Byte()
        Try
            bytes = IO.File.ReadAllBytes(file)
        Catch ex As Exception
            Return Fail(BASSError.BASS_ERROR_FILEOPEN)
        End Try
        Return CreateWavStream(bytes, file, flags)
    End Function

    ''' <summary>
    ''' The system argument is ignored. The whole content is read through the read callback before
    ''' the stream exists, and the seek callback is never called; the real engine reads through the
    ''' callbacks as it decodes.
    ''' </summary>
    Public Shared Function BASS_StreamCreateFileUser(system As Object, flags As BASSFlag, procs As BASS_FILEPROCS, user As IntPtr) As Integer
        Try
            Dim length As Long = procs.length(user)
            Dim content As New MemoryStream()
            Dim buffer(65535) As Byte
            Dim pinned As GCHandle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
            Try
                Do
                    Dim read As Integer = procs.read(pinned.AddrOfPinnedObject(), buffer.Length, user)
                    If read <= 0 Then Exit Do
                    content.Write(buffer, 0, read)
                Loop While length <= 0 OrElse content.Length < length
            Finally
                pinned.Free()
            End Try
            Dim handle As Integer = CreateWavStream(content.ToArray(), Nothing, flags)
            If handle = 0 Then
                procs.close(user)
            Else
                SyncLock engineLock
                    channels(handle).FileProcs = procs
                    channels(handle).FileProcsUser = user
                End SyncLock
            End If
            Return handle
        Catch ex As Exception
            Return Fail(BASSError.BASS_ERROR_FILEOPEN)
        End Try
    End Function

    ''' <summary>The proxy of BASS_CONFIG_NET_PROXY ("user:password@host:port", or "host:port"); none when Nothing or empty.</summary>
    Private Shared netProxy As String

    ''' <summary>
    ''' An http(s) url of WAV data is read whole (through the proxy of BASS_CONFIG_NET_PROXY, within
    ''' BASS_CONFIG_NET_TIMEOUT) and played as a file is; the offset is not used. One sent with no
    ''' length (a live stream) has none. Other schemes and codecs of internet streams are not here.
    ''' </summary>
    Public Shared Function BASS_StreamCreateURL(url As String, offset As Integer, flags As BASSFlag) As Integer
        If url IsNot Nothing AndAlso Not url.Contains("://") Then Return BASS_StreamCreateFile(url, flags)
        If url Is Nothing OrElse Not (url.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse url.StartsWith("https://", StringComparison.OrdinalIgnoreCase)) Then Return Fail(BASSError.BASS_ERROR_NOTAVAIL)
        Dim content As New MemoryStream(), live As Boolean
        Try
            Dim request As Net.HttpWebRequest = DirectCast(Net.WebRequest.Create(url), Net.HttpWebRequest)
            Dim timeout As Integer = BASS_GetConfig(BASSConfig.BASS_CONFIG_NET_TIMEOUT)
            If timeout > 0 Then request.Timeout = timeout : request.ReadWriteTimeout = timeout
            request.Proxy = Nothing
            If Not String.IsNullOrEmpty(netProxy) Then
                Dim at As Integer = netProxy.LastIndexOf("@"c)
                Dim proxy As New Net.WebProxy("http://" & netProxy.Substring(at + 1))
                If at > 0 Then
                    Dim login As String() = netProxy.Substring(0, at).Split({":"c}, 2)
                    proxy.Credentials = New Net.NetworkCredential(login(0), If(login.Length > 1, login(1), ""))
                End If
                request.Proxy = proxy
            End If
            Using response As Net.WebResponse = request.GetResponse(), body As Stream = response.GetResponseStream()
                body.CopyTo(content)
                live = response.ContentLength < 0
            End Using
        Catch ex As Net.WebException When ex.Status = Net.WebExceptionStatus.Timeout
            Return Fail(BASSError.BASS_ERROR_TIMEOUT)
        Catch ex As Exception
            Return Fail(BASSError.BASS_ERROR_FILEOPEN)
        End Try
        Dim handle As Integer = CreateWavStream(content.ToArray(), url, flags)
        If handle <> 0 Then
            SyncLock engineLock
                channels(handle).LengthUnknown = live
            End SyncLock
        End If
        Return handle
    End Function

    ''' <summary>Reads a RIFF/WAVE file: PCM (8, 16, 24, 32 bit) or IEEE float. Anything else is BASS_ERROR_FILEFORM.</summary>
    Private Shared Function CreateWavStream(bytes As Byte(), file As String, flags As BASSFlag) As Integer
        If bytes.Length < 12 OrElse Text.Encoding.ASCII.GetString(bytes, 0, 4) <> "RIFF" OrElse Text.Encoding.ASCII.GetString(bytes, 8, 4) <> "WAVE" Then Return Fail(BASSError.BASS_ERROR_FILEFORM)
        Dim ch As New Channel With {.FileName = file, .Flags = flags, .FileSize = bytes.Length}
        Dim formatTag As Integer = -1
        Dim pos As Integer = 12
        While pos + 8 <= bytes.Length
            Dim id As String = Text.Encoding.ASCII.GetString(bytes, pos, 4)
            Dim size As Integer = BitConverter.ToInt32(bytes, pos + 4)
            If size < 0 OrElse pos + 8 + size > bytes.Length Then size = bytes.Length - pos - 8
            If id = "fmt " AndAlso size >= 16 Then
                formatTag = BitConverter.ToUInt16(bytes, pos + 8)
                ch.Chans = BitConverter.ToUInt16(bytes, pos + 10)
                ch.Freq = BitConverter.ToInt32(bytes, pos + 12)
                ch.SourceBits = BitConverter.ToUInt16(bytes, pos + 22)
                If formatTag = &HFFFE AndAlso size >= 40 Then formatTag = BitConverter.ToUInt16(bytes, pos + 32)
            ElseIf id = "data" AndAlso formatTag <> -1 Then
                ch.DataOffset = pos + 8
                ch.Data = New Byte(size - 1) {}
                Buffer.BlockCopy(bytes, pos + 8, ch.Data, 0, size)
                Exit While
            End If
            pos += 8 + size + (size And 1)
        End While
        If ch.Data Is Nothing OrElse ch.Chans <= 0 OrElse ch.Freq <= 0 Then Return Fail(BASSError.BASS_ERROR_FILEFORM)
        If formatTag = 1 AndAlso (ch.SourceBits = 8 OrElse ch.SourceBits = 16 OrElse ch.SourceBits = 24 OrElse ch.SourceBits = 32) Then
            ch.ChannelType = BASSChannelType.BASS_CTYPE_STREAM_WAV_PCM
        ElseIf formatTag = 3 AndAlso (ch.SourceBits = 32 OrElse ch.SourceBits = 64) Then
            ch.IsFloatSource = True
            ch.ChannelType = BASSChannelType.BASS_CTYPE_STREAM_WAV_FLOAT
        Else
            Return Fail(BASSError.BASS_ERROR_CODEC)
        End If
        SyncLock engineLock
            ch.Handle = NewHandle()
            channels.Add(ch.Handle, ch)
        End SyncLock
        lastError = BASSError.BASS_OK
        Return ch.Handle
    End Function

    Public Shared Function BASS_StreamFree(handle As Integer) As Boolean
        Dim fired As New List(Of PendingSync)
        SyncLock engineLock
            Dim ch = GetChannel(handle)
            If ch Is Nothing Then Return False
            FreeChannel(ch, fired)
        End SyncLock
        RunSyncs(fired)
        Return Ok()
    End Function

    ''' <summary>Frees a channel (its sources too when it is a mixer made with BASS_FX_FREESOURCE) and queues its free syncs.</summary>
    Private Shared Sub FreeChannel(ch As Channel, fired As List(Of PendingSync))
        channels.Remove(ch.Handle)
        If ch.Mixer IsNot Nothing Then ch.Mixer.Sources.Remove(ch)
        For Each src In ch.Sources.ToList()
            src.Mixer = Nothing
            If (ch.Flags And BASSFlag.BASS_FX_FREESOURCE) <> 0 AndAlso Not ch.IsMixer Then FreeChannel(src, fired)
        Next
        ch.Sources.Clear()
        ch.State = BASSActive.BASS_ACTIVE_STOPPED
        If ch.FileProcs IsNot Nothing Then
            Dim procs As BASS_FILEPROCS = ch.FileProcs
            ch.FileProcs = Nothing
            Try
                procs.close(ch.FileProcsUser)
            Catch
            End Try
        End If
        For Each s In ch.Syncs
            If s.Kind = BASSSync.BASS_SYNC_FREE Then fired.Add(New PendingSync With {.Sync = s, .Channel = ch.Handle})
        Next
    End Sub

    Public Shared Function BASS_ChannelGetInfo(handle As Integer) As BASS_CHANNELINFO
        SyncLock engineLock
            Dim ch = GetChannel(handle)
            If ch Is Nothing Then Return Nothing
            lastError = BASSError.BASS_OK
            Return New BASS_CHANNELINFO With {.freq = ch.Freq, .chans = ch.Chans, .flags = ch.Flags, .ctype = ch.ChannelType, .origres = If(ch.IsMixer, 0, ch.SourceBits), .filename = ch.FileName}
        End SyncLock
    End Function

    ''' <summary>
    ''' The mode argument is ignored here, so the length is always in bytes.
    ''' </summary>
    Public Shared Function BASS_ChannelGetLength(handle As Integer, Optional mode As BASSMode = BASSMode.BASS_POS_BYTES) As Long
        SyncLock engineLock
            Dim ch = GetChannel(handle)
            If ch Is Nothing Then Return -1
            If ch.IsMixer OrElse ch.LengthUnknown Then lastError = BASSError.BASS_ERROR_NOTAVAIL : Return -1
            lastError = BASSError.BASS_OK
            Return ch.Length
        End SyncLock
    End Function

    ''' <summary>
    ''' The mode argument is ignored here; the position is always in bytes.
    ''' </summary>
    Public Shared Function BASS_ChannelGetPosition(handle As Integer, Optional mode As BASSMode = BASSMode.BASS_POS_BYTES) As Long
        SyncLock engineLock
            Dim ch = GetChannel(handle)
            If ch Is Nothing Then Return -1
            lastError = BASSError.BASS_OK
            Return ch.Position
        End SyncLock
    End Function

    Public Shared Function BASS_ChannelSetPosition(handle As Integer, pos As Long, Optional mode As BASSMode = BASSMode.BASS_POS_BYTES) As Boolean
        SyncLock engineLock
            Dim ch = GetChannel(handle)
            If ch Is Nothing Then Return False
            If ch.IsMixer Then
                ch.Position = 0
                ch.MixerEnded = False
                Return Ok()
            End If
            If pos < 0 OrElse pos > ch.Length Then Return Fail(BASSError.BASS_ERROR_POSITION) <> 0
            Dim align As Integer = ch.Chans * ch.OutputSampleBytes
            ch.Position = pos - pos Mod align
            If ch.State = BASSActive.BASS_ACTIVE_STOPPED AndAlso ch.Position < ch.Length AndAlso (ch.Flags And BASSFlag.BASS_STREAM_DECODE) <> 0 Then ch.State = BASSActive.BASS_ACTIVE_PLAYING
            Return Ok()
        End SyncLock
    End Function

    Public Shared Function BASS_StreamGetFilePosition(handle As Integer, mode As BASSMode) As Long
        SyncLock engineLock
            Dim ch = GetChannel(handle)
            If ch Is Nothing OrElse ch.IsMixer Then Return -1
            lastError = BASSError.BASS_OK
            Select Case mode
                Case BASSMode.BASS_FILEPOS_START : Return ch.DataOffset
                Case BASSMode.BASS_FILEPOS_END, BASSMode.BASS_FILEPOS_SIZE : Return ch.FileSize
                Case Else : Return ch.DataOffset + ch.Position \ ch.OutputSampleBytes * (ch.SourceBits \ 8)
            End Select
        End SyncLock
    End Function

    Public Shared Function BASS_ChannelSeconds2Bytes(handle As Integer, pos As Double) As Long
        SyncLock engineLock
            Dim ch = GetChannel(handle)
            If ch Is Nothing Then Return -1
            Dim align As Integer = ch.Chans * ch.OutputSampleBytes
            Return CLng(Math.Floor(pos * ch.Freq)) * align
        End SyncLock
    End Function

    Public Shared Function BASS_ChannelBytes2Seconds(handle As Integer, pos As Long) As Double
        SyncLock engineLock
            Dim ch = GetChannel(handle)
            If ch Is Nothing Then Return -1
            Return pos / ch.BytesPerSecond
        End SyncLock
    End Function

    ''' <summary>
    ''' No tags of any kind are given here: every call answers BASS_ERROR_NOTAVAIL with a zero
    ''' pointer, where the real engine returns the requested tags when the stream has them.
    ''' </summary>
    Public Shared Function BASS_ChannelGetTags(handle As Integer, tags As BASSTag) As IntPtr
        lastError = BASSError.BASS_ERROR_NOTAVAIL
        Return IntPtr.Zero
    End Function

    ''' <summary>
    ''' Always Nothing with BASS_ERROR_NOTAVAIL here; the real binding returns a WMA stream's tags.
    ''' </summary>
    Public Shared Function BASS_ChannelGetTagsWMA(handle As Integer) As String()
        lastError = BASSError.BASS_ERROR_NOTAVAIL
        Return Nothing
    End Function
#End Region

#Region "Playback"
    Public Shared Function BASS_ChannelPlay(handle As Integer, restart As Boolean) As Boolean
        SyncLock engineLock
            Dim ch = GetChannel(handle)
            If ch Is Nothing Then Return False
            If initialisedDevice = -1 Then Return Fail(BASSError.BASS_ERROR_INIT) <> 0
            If (ch.Flags And BASSFlag.BASS_STREAM_DECODE) <> 0 Then Return Fail(BASSError.BASS_ERROR_DECODE) <> 0
            If restart Then
                ch.Position = 0
                ch.MixerEnded = False
            End If
            If Not ch.IsMixer AndAlso ch.Position >= ch.Length Then ch.Position = 0
            If ch.IsMixer Then ch.MixerEnded = False
            ch.State = BASSActive.BASS_ACTIVE_PLAYING
            lastTickMs = clock.ElapsedMilliseconds
            StartClock()
            Return Ok()
        End SyncLock
    End Function

    Public Shared Function BASS_ChannelPause(handle As Integer) As Boolean
        SyncLock engineLock
            Dim ch = GetChannel(handle)
            If ch Is Nothing Then Return False
            If ch.State <> BASSActive.BASS_ACTIVE_PLAYING Then Return Fail(BASSError.BASS_ERROR_NOPLAY) <> 0
            ch.State = BASSActive.BASS_ACTIVE_PAUSED
            Return Ok()
        End SyncLock
    End Function

    Public Shared Function BASS_ChannelStop(handle As Integer) As Boolean
        SyncLock engineLock
            Dim ch = GetChannel(handle)
            If ch Is Nothing Then Return False
            If (ch.Flags And BASSFlag.BASS_STREAM_DECODE) = 0 OrElse ch.IsMixer Then ch.State = BASSActive.BASS_ACTIVE_STOPPED
            Return Ok()
        End SyncLock
    End Function

    Public Shared Function BASS_ChannelIsActive(handle As Integer) As BASSActive
        SyncLock engineLock
            Dim ch = GetChannel(handle)
            If ch Is Nothing Then Return BASSActive.BASS_ACTIVE_STOPPED
            If (ch.Flags And BASSFlag.BASS_STREAM_DECODE) <> 0 AndAlso Not ch.IsMixer Then
                If ch.Mixer IsNot Nothing AndAlso (ch.MixerFlags And BASSFlag.BASS_MIXER_PAUSE) <> 0 Then Return BASSActive.BASS_ACTIVE_PAUSED
                Return If(ch.Position < ch.Length, BASSActive.BASS_ACTIVE_PLAYING, BASSActive.BASS_ACTIVE_STOPPED)
            End If
            Return ch.State
        End SyncLock
    End Function

    Public Shared Function BASS_ChannelSetSync(handle As Integer, type As BASSSync, param As Long, proc As SYNCPROC, user As IntPtr) As Integer
        SyncLock engineLock
            Dim ch = GetChannel(handle)
            If ch Is Nothing Then Return 0
            Dim s As New Sync With {.Handle = NewHandle(), .Type = type, .Param = param, .Proc = proc, .User = user}
            ch.Syncs.Add(s)
            lastError = BASSError.BASS_OK
            Return s.Handle
        End SyncLock
    End Function

    Public Shared Function BASS_ChannelRemoveSync(handle As Integer, sync As Integer) As Boolean
        SyncLock engineLock
            Dim ch = GetChannel(handle)
            If ch Is Nothing Then Return False
            If ch.Syncs.RemoveAll(Function(s) s.Handle = sync) = 0 Then Return Fail(BASSError.BASS_ERROR_HANDLE) <> 0
            Return Ok()
        End SyncLock
    End Function

    Public Shared Function BASS_ChannelSetAttribute(handle As Integer, attrib As BASSAttribute, value As Single) As Boolean
        SyncLock engineLock
            Dim ch = GetChannel(handle)
            If ch Is Nothing Then Return False
            ch.Slides.Remove(attrib)
            ch.Attributes(attrib) = value
            Return Ok()
        End SyncLock
    End Function

    Public Shared Function BASS_ChannelGetAttribute(handle As Integer, attrib As BASSAttribute, ByRef value As Single) As Boolean
        SyncLock engineLock
            Dim ch = GetChannel(handle)
            If ch Is Nothing Then Return False
            ' Only attributes already in the dictionary are found, volume and pan from the start
            ' and others once set. So BASS_ATTRIB_FREQ gives BASS_ERROR_ILLTYPE until it is set,
            ' whereas the real engine reports the channel's sample rate.
            If Not ch.Attributes.TryGetValue(attrib, value) Then Return Fail(BASSError.BASS_ERROR_ILLTYPE) <> 0
            Return Ok()
        End SyncLock
    End Function

    ''' <summary>Moves the attribute to value over time ms with the clock, then fires the channel's slide syncs.</summary>
    Public Shared Function BASS_ChannelSlideAttribute(handle As Integer, attrib As BASSAttribute, value As Single, time As Integer) As Boolean
        SyncLock engineLock
            Dim ch = GetChannel(handle)
            If ch Is Nothing Then Return False
            Dim current As Single
            ch.Attributes.TryGetValue(attrib, current)
            ' The target value is taken as it stands. Sliding the volume to -1 leaves the
            ' attribute at -1 and the channel playing, whereas the real engine stops the channel
            ' at the end of such a slide.
            ch.Slides(attrib) = New Slide With {.FromValue = current, .ToValue = value, .StartTicks = clock.ElapsedMilliseconds, .DurationMs = Math.Max(0, time)}
            StartClock()
            Return Ok()
        End SyncLock
    End Function

    Public Shared Function BASS_ChannelIsSliding(handle As Integer, attrib As BASSAttribute) As Boolean
        SyncLock engineLock
            Dim ch = GetChannel(handle)
            Return ch IsNot Nothing AndAlso ch.Slides.ContainsKey(attrib)
        End SyncLock
    End Function

    ''' <summary>
    ''' The priority is ignored, and the effect is only recorded: it never changes the samples
    ''' handed out or the levels, unlike the real engine, which applies the effect to the channel's
    ''' sound.
    ''' </summary>
    Public Shared Function BASS_ChannelSetFX(handle As Integer, type As BASSFXType, priority As Integer) As Integer
        SyncLock engineLock
            Dim ch = GetChannel(handle)
            If ch Is Nothing Then Return 0
            Dim fx As Integer = NewHandle()
            ch.Effects.Add(fx, type)
            lastError = BASSError.BASS_OK
            Return fx
        End SyncLock
    End Function

    ''' <summary>
    ''' The parameters are only stored against the effect handle; nothing here reads them back or
    ''' applies them to the sound.
    ''' </summary>
    Public Shared Function BASS_FXSetParameters(handle As Integer, par As Object) As Boolean
        SyncLock engineLock
            For Each ch In channels.Values
                If ch.Effects.ContainsKey(handle) Then
                    ch.Effects(handle) = par
                    Return Ok()
                End If
            Next
        End SyncLock
        Return Fail(BASSError.BASS_ERROR_HANDLE) <> 0
    End Function

    Public Shared Function BASS_ChannelRemoveFX(handle As Integer, fx As Integer) As Boolean
        SyncLock engineLock
            Dim ch = GetChannel(handle)
            If ch Is Nothing Then Return False
            If Not ch.Effects.Remove(fx) Then Return Fail(BASSError.BASS_ERROR_HANDLE) <> 0
            Return Ok()
        End SyncLock
    End Function

    ''' <summary>DSPs are set through the player's own native helper (stubs/MusicBeeBass), which sets none in the engine: there is none to remove.</summary>
    Public Shared Function BASS_ChannelRemoveDSP(handle As Integer, dsp As Integer) As Boolean
        ' Always fails with BASS_ERROR_HANDLE, for any handle or DSP.
        Return Fail(BASSError.BASS_ERROR_HANDLE) <> 0
    End Function
#End Region

#Region "Sample data"
    ''' <summary>
    ''' Decoding channels hand out their samples and move on; others are only looked at. length may
    ''' carry BASS_DATA_FLOAT or ask for an FFT (BASS_DATA_FFT*).
    ''' </summary>
    Public Shared Function BASS_ChannelGetData(handle As Integer, buffer As Single(), length As Integer) As Integer
        Return GetData(handle, buffer, length, 4)
    End Function

    Public Shared Function BASS_ChannelGetData(handle As Integer, buffer As Short(), length As Integer) As Integer
        Return GetData(handle, buffer, length, 2)
    End Function

    Public Shared Function BASS_ChannelGetData(handle As Integer, buffer As Byte(), length As Integer) As Integer
        Return GetData(handle, buffer, length, 1)
    End Function

    Private Shared Function GetData(handle As Integer, buffer As Array, length As Integer, elementBytes As Integer) As Integer
        SyncLock engineLock
            Dim ch = GetChannel(handle)
            If ch Is Nothing Then Return -1
            ' A mixer hands out no data here (BASS_ERROR_NOTAVAIL and -1), where the real mixer
            ' returns its mixed output.
            If ch.IsMixer Then Return Fail(BASSError.BASS_ERROR_NOTAVAIL) - 1
            If (length And &H80000000) <> 0 Then Return GetFft(ch, DirectCast(buffer, Single()), CType(length, BASSData))
            Dim asFloat As Boolean = (length And BASSData.BASS_DATA_FLOAT) <> 0 OrElse (ch.Flags And BASSFlag.BASS_SAMPLE_FLOAT) <> 0
            Dim sampleBytes As Integer = If(asFloat, 4, ch.OutputSampleBytes)
            Dim byteCount As Integer = Math.Min(length And &HFFFFFFF, buffer.Length * elementBytes)
            Dim isDecoding As Boolean = (ch.Flags And BASSFlag.BASS_STREAM_DECODE) <> 0
            Dim firstSample As Long = ch.Position \ ch.OutputSampleBytes
            Dim totalSamples As Long = ch.FrameCount * ch.Chans
            Dim count As Integer = CInt(Math.Min(byteCount \ sampleBytes, totalSamples - firstSample))
            If count <= 0 Then
                If isDecoding Then Return Fail(BASSError.BASS_ERROR_ENDED) - 1
                count = 0
            End If
            Dim raw(count * sampleBytes - 1) As Byte
            For i As Integer = 0 To count - 1
                Dim s As Long = firstSample + i
                Dim v As Single = ch.Sample(s \ ch.Chans, CInt(s Mod ch.Chans))
                If ch.Encoder IsNot Nothing Then ch.Encoder.Write(v)
                If asFloat Then
                    Array.Copy(BitConverter.GetBytes(v), 0, raw, i * 4, 4)
                ElseIf sampleBytes = 1 Then
                    raw(i) = CByte(Math.Max(0, Math.Min(255, Math.Round(v * 128 + 128))))
                Else
                    Array.Copy(BitConverter.GetBytes(CShort(Math.Max(-32768, Math.Min(32767, Math.Round(v * 32768))))), 0, raw, i * 2, 2)
                End If
            Next
            System.Buffer.BlockCopy(raw, 0, buffer, 0, raw.Length)
            If isDecoding Then ch.Position += CLng(count) * ch.OutputSampleBytes
            lastError = BASSError.BASS_OK
            Return raw.Length
        End SyncLock
    End Function

    ''' <summary>Magnitudes of a Hann-windowed FFT of the samples at the position (mono mix, or each channel with BASS_DATA_FFT_INDIVIDUAL).</summary>
    Friend Shared Function GetFft(ch As Channel, buffer As Single(), flags As BASSData) As Integer
        Dim size As Integer = 256 << (flags And &H7)
        Dim individual As Boolean = (flags And BASSData.BASS_DATA_FFT_INDIVIDUAL) <> 0
        Dim bands As Integer = size \ 2
        Dim channelsOut As Integer = If(individual, ch.Chans, 1)
        Dim firstFrame As Long = ch.Position \ (ch.Chans * ch.OutputSampleBytes)
        For c As Integer = 0 To channelsOut - 1
            Dim re(size - 1), im(size - 1) As Double
            For i As Integer = 0 To size - 1
                Dim v As Double
                If individual Then
                    v = ch.Sample(firstFrame + i, c)
                Else
                    For k As Integer = 0 To ch.Chans - 1
                        v += ch.Sample(firstFrame + i, k)
                    Next
                    v /= ch.Chans
                End If
                re(i) = v * (0.5 - 0.5 * Math.Cos(2 * Math.PI * i / (size - 1)))
            Next
            Fft(re, im)
            For b As Integer = 0 To bands - 1
                Dim index As Integer = b * channelsOut + c
                If index < buffer.Length Then buffer(index) = CSng(Math.Sqrt(re(b) * re(b) + im(b) * im(b)) * 2 / size)
            Next
        Next
        lastError = BASSError.BASS_OK
        Return bands * channelsOut * 4
    End Function

    Private Shared Sub Fft(re As Double(), im As Double())
        Dim n As Integer = re.Length
        Dim j As Integer = 0
        For i As Integer = 1 To n - 1
            Dim bit As Integer = n >> 1
            While (j And bit) <> 0
                j = j Xor bit
                bit >>= 1
            End While
            j = j Or bit
            If i < j Then
                Dim t = re(i) : re(i) = re(j) : re(j) = t
                t = im(i) : im(i) = im(j) : im(j) = t
            End If
        Next
        Dim len As Integer = 2
        While len <= n
            Dim ang As Double = -2 * Math.PI / len
            For i As Integer = 0 To n - 1 Step len
                For k As Integer = 0 To len \ 2 - 1
                    Dim wr = Math.Cos(ang * k), wi = Math.Sin(ang * k)
                    Dim ur = re(i + k), ui = im(i + k)
                    Dim vr = re(i + k + len \ 2) * wr - im(i + k + len \ 2) * wi
                    Dim vi = re(i + k + len \ 2) * wi + im(i + k + len \ 2) * wr
                    re(i + k) = ur + vr : im(i + k) = ui + vi
                    re(i + k + len \ 2) = ur - vr : im(i + k + len \ 2) = ui - vi
                Next
            Next
            len <<= 1
        End While
    End Sub

    ''' <summary>Peak (or RMS) of each channel over the next seconds of samples, 0..1, at the position.</summary>
    Friend Shared Function GetLevels(ch As Channel, levels As Single(), seconds As Single, flags As BASSData) As Boolean
        Dim frames As Long = Math.Max(1, CLng(seconds * ch.Freq))
        Dim firstFrame As Long = ch.Position \ (ch.Chans * ch.OutputSampleBytes)
        Dim outs As Integer = If((flags And BASSData.BASS_LEVEL_MONO) <> 0, 1, If((flags And BASSData.BASS_LEVEL_STEREO) <> 0, 2, ch.Chans))
        Dim rms As Boolean = (flags And BASSData.BASS_LEVEL_RMS) <> 0
        Dim volume As Single = ch.Attributes(BASSAttribute.BASS_ATTRIB_VOL)
        For o As Integer = 0 To Math.Min(outs, levels.Length) - 1
            Dim acc As Double = 0
            For f As Long = firstFrame To Math.Min(firstFrame + frames, ch.FrameCount) - 1
                Dim v As Double
                If outs = 1 Then
                    For k As Integer = 0 To ch.Chans - 1
                        v += ch.Sample(f, k)
                    Next
                    v /= ch.Chans
                Else
                    v = ch.Sample(f, Math.Min(o, ch.Chans - 1))
                End If
                If rms Then acc += v * v Else acc = Math.Max(acc, Math.Abs(v))
            Next
            levels(o) = CSng(If(rms, Math.Sqrt(acc / frames), acc) * volume)
        Next
        lastError = BASSError.BASS_OK
        Return True
    End Function

    ''' <summary>Left peak in the low word, right in the high word, 0..32768.</summary>
    Public Shared Function BASS_ChannelGetLevel(handle As Integer) As Integer
        SyncLock engineLock
            Dim ch = GetChannel(handle)
            If ch Is Nothing Then Return -1
            ' For a mixer, only the first source's level is reported, and other sources are left
            ' out; the real mixer gives the level of its mixed output.
            Dim source As Channel = If(ch.IsMixer, ch.Sources.FirstOrDefault(), ch)
            If source Is Nothing OrElse ch.State <> BASSActive.BASS_ACTIVE_PLAYING Then Return 0
            Dim levels(1) As Single
            GetLevels(source, levels, 0.02F, BASSData.BASS_LEVEL_STEREO)
            Return CInt(Math.Min(1, levels(0)) * 32768) Or (CInt(Math.Min(1, levels(1)) * 32768) << 16)
        End SyncLock
    End Function
#End Region

#Region "Clock"
    Private Shared Sub StartClock()
        If clockThread IsNot Nothing Then Return
        lastTickMs = clock.ElapsedMilliseconds
        clockThread = New Thread(AddressOf RunClock) With {.IsBackground = True, .Name = "Bass clock"}
        clockThread.Start()
    End Sub

    Private Shared Sub RunClock()
        Do
            Thread.Sleep(clockPeriodMs)
            Tick()
        Loop
    End Sub

    ''' <summary>Advances every playing channel by the time since the last tick, and fires the syncs that come due.</summary>
    Friend Shared Sub Tick()
        Dim fired As New List(Of PendingSync)
        SyncLock engineLock
            Dim now As Long = clock.ElapsedMilliseconds
            Dim seconds As Double = (now - lastTickMs) / 1000.0
            lastTickMs = now
            For Each ch In channels.Values.ToList()
                For Each attrib In ch.Slides.Keys.ToList()
                    Dim sl = ch.Slides(attrib)
                    Dim done As Double = If(sl.DurationMs = 0, 1, Math.Min(1, (now - sl.StartTicks) / CDbl(sl.DurationMs)))
                    ch.Attributes(attrib) = CSng(sl.FromValue + (sl.ToValue - sl.FromValue) * done)
                    If done >= 1 Then
                        ch.Slides.Remove(attrib)
                        For Each s In ch.Syncs
                            If s.Kind = BASSSync.BASS_SYNC_SLIDE Then fired.Add(New PendingSync With {.Sync = s, .Channel = ch.Handle, .Data = attrib})
                        Next
                    End If
                Next
                If ch.State <> BASSActive.BASS_ACTIVE_PLAYING OrElse Not channels.ContainsKey(ch.Handle) Then Continue For
                If ch.IsMixer Then
                    AdvanceMixer(ch, seconds, fired)
                ElseIf ch.Mixer Is Nothing AndAlso (ch.Flags And BASSFlag.BASS_STREAM_DECODE) = 0 Then
                    Advance(ch, seconds, fired)
                    If ch.Position >= ch.Length Then EndChannel(ch, fired)
                End If
            Next
            For Each ps In fired
                If (ps.Sync.Type And BASSSync.BASS_SYNC_ONETIME) <> 0 Then
                    Dim owner As Channel = Nothing
                    If channels.TryGetValue(ps.Channel, owner) Then owner.Syncs.Remove(ps.Sync)
                End If
            Next
        End SyncLock
        RunSyncs(fired)
    End Sub

    Private Shared Sub AdvanceMixer(mixer As Channel, seconds As Double, fired As List(Of PendingSync))
        mixer.Position += CLng(seconds * mixer.Freq) * mixer.Chans * mixer.OutputSampleBytes
        For Each src In mixer.Sources.ToList()
            If (src.MixerFlags And BASSFlag.BASS_MIXER_PAUSE) <> 0 Then Continue For
            Dim t As Double = seconds
            If src.MixerDelaySeconds > 0 Then
                Dim used As Double = Math.Min(t, src.MixerDelaySeconds)
                src.MixerDelaySeconds -= used
                t -= used
            End If
            Advance(src, t, fired)
            If src.Position >= src.Length Then
                mixer.Sources.Remove(src)
                src.Mixer = Nothing
                EndChannel(src, fired)
                If (src.MixerFlags And BASSFlag.BASS_STREAM_AUTOFREE) <> 0 Then FreeChannel(src, fired)
            End If
        Next
        If mixer.Sources.Count = 0 AndAlso (mixer.Flags And BASSFlag.BASS_MIXER_END) <> 0 AndAlso Not mixer.MixerEnded Then
            mixer.MixerEnded = True
            mixer.State = BASSActive.BASS_ACTIVE_STOPPED
            For Each s In mixer.Syncs
                If s.Kind = BASSSync.BASS_SYNC_END Then fired.Add(New PendingSync With {.Sync = s, .Channel = mixer.Handle})
            Next
        End If
    End Sub

    Private Shared Sub Advance(ch As Channel, seconds As Double, fired As List(Of PendingSync))
        If seconds <= 0 Then Return
        ' A tempo of +10% plays the channel 10% faster.
        Dim tempo As Single
        If ch.Attributes.TryGetValue(BASSAttribute.BASS_ATTRIB_TEMPO, tempo) Then seconds *= 1 + tempo / 100
        Dim align As Integer = ch.Chans * ch.OutputSampleBytes
        Dim oldPos As Long = ch.Position
        Dim newPos As Long = Math.Min(ch.Length, oldPos + CLng(seconds * ch.Freq) * align)
        ch.Position = newPos
        For Each s In ch.Syncs
            If s.Kind = BASSSync.BASS_SYNC_POS AndAlso s.Param >= oldPos AndAlso s.Param < newPos + If(newPos >= ch.Length, align, 0) Then
                fired.Add(New PendingSync With {.Sync = s, .Channel = ch.Handle})
            End If
        Next
    End Sub

    Private Shared Sub EndChannel(ch As Channel, fired As List(Of PendingSync))
        If ch.Mixer Is Nothing AndAlso (ch.Flags And BASSFlag.BASS_STREAM_DECODE) = 0 Then ch.State = BASSActive.BASS_ACTIVE_STOPPED
        For Each s In ch.Syncs
            If s.Kind = BASSSync.BASS_SYNC_END Then fired.Add(New PendingSync With {.Sync = s, .Channel = ch.Handle})
        Next
        If ch.Mixer Is Nothing AndAlso (ch.Flags And (BASSFlag.BASS_STREAM_AUTOFREE Or BASSFlag.BASS_STREAM_DECODE)) = BASSFlag.BASS_STREAM_AUTOFREE Then FreeChannel(ch, fired)
    End Sub

    Private Shared Sub RunSyncs(fired As List(Of PendingSync))
        For Each ps In fired
            Try
                ps.Sync.Proc?.Invoke(ps.Sync.Handle, ps.Channel, ps.Data, ps.Sync.User)
            Catch
                ' A callback's exception stays in the callback, as with the native engine.
            End Try
        Next
    End Sub
#End Region

End Class
