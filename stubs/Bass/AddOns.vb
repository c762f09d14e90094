' Stand-in for the BASS add-ons the player calls (part of the Bass stand-in, see Bass.vb).
' BassMix mixes the player's streams on the stand-in's clock; BassFx effects are accepted and
' kept; BassTags reads what a WAV stream has; BassEnc writes a channel's samples to a WAV file
' (BASS_ENCODE_PCM). CD, ASIO, WASAPI, WMA, command-line encoders and Winamp can't be had here:
' they find no device or plug-in and answer with the engine's "not available" codes.
Partial Public NotInheritable Class Bass

    Public NotInheritable Class BassMix
        Public Shared Function Load() As Boolean
            Return True
        End Function

        Public Shared Function BASS_Mixer_StreamCreate(freq As Integer, chans As Integer, flags As BASSFlag) As Integer
            If freq <= 0 OrElse chans <= 0 Then Return Fail(BASSError.BASS_ERROR_FORMAT)
            Dim mixer As New Channel With {.IsMixer = True, .Freq = freq, .Chans = chans, .Flags = flags, .SourceBits = 32, .ChannelType = BASSChannelType.BASS_CTYPE_STREAM_MIXER}
            SyncLock engineLock
                mixer.Handle = NewHandle()
                channels.Add(mixer.Handle, mixer)
            End SyncLock
            lastError = BASSError.BASS_OK
            Return mixer.Handle
        End Function

        Public Shared Function BASS_Mixer_StreamAddChannel(handle As Integer, channel As Integer, flags As BASSFlag) As Boolean
            Return BASS_Mixer_StreamAddChannelEx(handle, channel, flags, 0, 0)
        End Function

        ''' <summary>start is a delay in the mixer's bytes before the source is heard.</summary>
        Public Shared Function BASS_Mixer_StreamAddChannelEx(handle As Integer, channel As Integer, flags As BASSFlag, start As Long, length As Long) As Boolean
            SyncLock engineLock
                Dim mixer = GetChannel(handle)
                Dim source = GetChannel(channel)
                If mixer Is Nothing OrElse source Is Nothing Then Return False
                If Not mixer.IsMixer Then Return Fail(BASSError.BASS_ERROR_HANDLE) <> 0
                If (source.Flags And BASSFlag.BASS_STREAM_DECODE) = 0 Then Return Fail(BASSError.BASS_ERROR_DECODE) <> 0
                If source.Mixer IsNot Nothing Then Return Fail(BASSError.BASS_ERROR_ALREADY) <> 0
                source.Mixer = mixer
                source.MixerFlags = flags
                ' The length argument is never read in this stub, so a source keeps feeding the
                ' mixer until it ends, unlike BASSmix, where a non-zero length limits how many
                ' bytes of the source are mixed. The start delay is turned into seconds at the
                ' mixer's byte rate.
                source.MixerDelaySeconds = If(start > 0, start / mixer.BytesPerSecond, 0)
                mixer.Sources.Add(source)
                mixer.MixerEnded = False
                Return Ok()
            End SyncLock
        End Function

        Public Shared Function BASS_Mixer_ChannelSetMatrix(handle As Integer, matrix As Single(,)) As Boolean
            SyncLock engineLock
                Dim source = GetChannel(handle)
                If source Is Nothing Then Return False
                If source.Mixer Is Nothing Then Return Fail(BASSError.BASS_ERROR_HANDLE) <> 0
                ' The matrix is ignored in this stub: the call succeeds for any source already in
                ' a mixer, but its channel routing is unchanged, unlike BASSmix, which applies the
                ' matrix to the source's mix.
                Return Ok()
            End SyncLock
        End Function

        Public Shared Function BASS_Mixer_ChannelGetLevelEx(handle As Integer, levels As Single(), length As Single, flags As BASSData) As Boolean
            SyncLock engineLock
                Dim source = GetChannel(handle)
                If source Is Nothing OrElse source.IsMixer Then Return False
                Return GetLevels(source, levels, length, flags)
            End SyncLock
        End Function

        Public Shared Function BASS_Mixer_ChannelGetData(handle As Integer, buffer As Single(), length As Integer) As Integer
            SyncLock engineLock
                Dim source = GetChannel(handle)
                If source Is Nothing OrElse source.IsMixer Then Return -1
                If (length And &H80000000) <> 0 Then Return GetFft(source, buffer, CType(length, BASSData))
            End SyncLock
            ' Only FFT requests (length with the high bit set) are answered in this stub, and a
            ' request for plain sample data always fails with BASS_ERROR_NOTAVAIL, unlike BASSmix,
            ' which also hands out the source's sample data.
            Return Fail(BASSError.BASS_ERROR_NOTAVAIL) - 1
        End Function

        Public Shared Function BASS_Mixer_ChannelSetSync(handle As Integer, type As BASSSync, param As Long, proc As SYNCPROC, user As IntPtr) As Integer
            Return BASS_ChannelSetSync(handle, type, param, proc, user)
        End Function

        Public Shared Function BASS_Mixer_ChannelRemoveSync(handle As Integer, sync As Integer) As Boolean
            Return BASS_ChannelRemoveSync(handle, sync)
        End Function
    End Class

    Public NotInheritable Class BassFx
        Public Shared Function Load() As Boolean
            Return True
        End Function

        ''' <summary>The tempo stream is the channel itself: its BASS_ATTRIB_TEMPO (in percent) sets how fast the clock plays it.</summary>
        Public Shared Function BASS_FX_TempoCreate(channel As Integer, flags As BASSFlag) As Integer
            SyncLock engineLock
                If GetChannel(channel) Is Nothing Then Return 0
                Ok()
                ' This stub hands back the source's own handle rather than creating a new tempo
                ' stream, unlike BASS_FX, where the tempo stream has its own handle. The stub also
                ' never checks the flags or whether the source is a decoding channel, so
                ' attributes set on the returned handle land on the source itself.
                Return channel
            End SyncLock
        End Function

        Public Class BASS_BFX_VOLUME
            Public lChannel As Integer
            Public fVolume As Single = 1.0F
            Public Sub New()
            End Sub
            Public Sub New(volume As Single)
                fVolume = volume
            End Sub
        End Class

        Public Class BASS_BFX_DAMP
            Public fTarget, fQuiet, fRate, fGain, fDelay As Single
            Public lChannel As Integer
            Public Sub Preset_Soft()
                fTarget = 0.92F
                fQuiet = 0.02F
                fRate = 0.01F
                fGain = 1.0F
                fDelay = 0.5F
            End Sub
        End Class

        Public Class BASS_BFX_COMPRESSOR
            Public fGain, fThreshold, fRatio, fAttack, fRelease As Single
            Public lChannel As Integer
        End Class

        Public Class BASS_BFX_PEAKEQ
            Public lBand As Integer
            Public fBandwidth, fQ, fCenter, fGain As Single
            Public lChannel As Integer
        End Class
    End Class

    Public NotInheritable Class BassTags
        Public Class TAG_INFO
            Public Title As String = ""
            Public Artist As String = ""
            Public Album As String = ""
            Public Genre As String = ""
            Public Comment As String = ""
            Public Year As String = ""
            Public Track As String = ""
            Public Bitrate As Integer
            Public ChannelInfo As New BASS_CHANNELINFO
            Public Filename As String = ""
        End Class

        ''' <summary>A WAV stream has no tags to speak of: the format, file name and PCM bit rate.</summary>
        Public Shared Function BASS_TAG_GetFromFile(handle As Integer, tags As TAG_INFO) As Boolean
            Dim info = BASS_ChannelGetInfo(handle)
            If info Is Nothing Then Return False
            SyncLock engineLock
                Dim ch = GetChannel(handle)
                If ch Is Nothing OrElse ch.IsMixer Then Return False
                tags.ChannelInfo = info
                tags.Filename = If(ch.FileName, "")
                tags.Bitrate = CInt(CLng(ch.Freq) * ch.Chans * ch.SourceBits \ 1000)
            End SyncLock
            Return True
        End Function

        ''' <summary>Only internet streams carry these tags; there are none here.</summary>
        Public Shared Function BASS_TAG_GetFromURL(handle As Integer, tags As TAG_INFO, Optional notUsed As Boolean = False) As Boolean
            lastError = BASSError.BASS_ERROR_NOTAVAIL
            Return False
        End Function
    End Class

    Public NotInheritable Class BassCd
        <Flags> Public Enum BASSCDRWFlags As Integer
            BASS_CD_RWFLAG_READCDDA = &H20000
            BASS_CD_RWFLAG_READCDDASIA = &H40000
        End Enum
        Public Enum BASSCDId As Integer
            BASS_CDID_UPC = 1
            BASS_CDID_CDDB = 2
            BASS_CDID_CDDB2 = 3
            BASS_CDID_MUSICBRAINZ = 6
        End Enum
        Public Enum BASSCDDoor As Integer
            BASS_CD_DOOR_CLOSE = 0
            BASS_CD_DOOR_OPEN = 1
        End Enum
        Public Class BASS_CD_INFO
            Public vendor, product, rev As String
            Public DriveLetter As Char
            Public rwflags As BASSCDRWFlags
            Public cdtext As Boolean
            Public cache, maxspeed As Integer
        End Class

        ' No CD drive: every call finds none.
        Public Shared Function BASS_CD_GetInfo(drive As Integer) As BASS_CD_INFO
            lastError = BASSError.BASS_ERROR_DEVICE
            Return Nothing
        End Function
        Public Shared Function BASS_CD_IsReady(drive As Integer) As Boolean
            Return Fail(BASSError.BASS_ERROR_DEVICE) <> 0
        End Function
        Public Shared Function BASS_CD_Release(drive As Integer) As Boolean
            Return Fail(BASSError.BASS_ERROR_DEVICE) <> 0
        End Function
        Public Shared Function BASS_CD_Door(drive As Integer, action As BASSCDDoor) As Boolean
            Return Fail(BASSError.BASS_ERROR_DEVICE) <> 0
        End Function
        Public Shared Function BASS_CD_GetTracks(drive As Integer) As Integer
            Return Fail(BASSError.BASS_ERROR_DEVICE) - 1
        End Function
        Public Shared Function BASS_CD_GetTrackLength(drive As Integer, track As Integer) As Integer
            Return Fail(BASSError.BASS_ERROR_DEVICE) - 1
        End Function
        Public Shared Function BASS_CD_GetTrackPregap(drive As Integer, track As Integer) As Integer
            Return Fail(BASSError.BASS_ERROR_DEVICE) - 1
        End Function
        Public Shared Function BASS_CD_GetID(drive As Integer, id As BASSCDId) As String
            lastError = BASSError.BASS_ERROR_DEVICE
            Return Nothing
        End Function
        Public Shared Function BASS_CD_GetIDText(drive As Integer) As String()
            lastError = BASSError.BASS_ERROR_DEVICE
            Return Nothing
        End Function
        Public Shared Function BASS_CD_GetSpeedFactor(drive As Integer) As Single
            Return Fail(BASSError.BASS_ERROR_DEVICE) - 1
        End Function
        Public Shared Function BASS_CD_SetSpeed(drive As Integer, speed As Integer) As Boolean
            Return Fail(BASSError.BASS_ERROR_DEVICE) <> 0
        End Function
        Public Shared Function BASS_CD_SetCache(drive As Integer, enable As Boolean) As Boolean
            Return Fail(BASSError.BASS_ERROR_DEVICE) <> 0
        End Function
        Public Shared Function BASS_CD_StreamCreate(drive As Integer, track As Integer, flags As BASSFlag) As Integer
            Return Fail(BASSError.BASS_ERROR_DEVICE)
        End Function
        Public Shared Function BASS_CD_StreamSetTrack(handle As Integer, track As Integer) As Boolean
            Return Fail(BASSError.BASS_ERROR_HANDLE) <> 0
        End Function
    End Class

    Public NotInheritable Class BassAsio
        Public Enum BASSASIOActive As Integer
            BASS_ASIO_ACTIVE_DISABLED = 0
            BASS_ASIO_ACTIVE_ENABLED = 1
            BASS_ASIO_ACTIVE_PAUSED = 2
        End Enum
        Public Class BASS_ASIO_DEVICEINFO
            Public name, driver As String
        End Class
        Public Class BASS_ASIO_INFO
            Public name As String
            Public inputs, outputs, bufmin, bufmax, bufpref, bufgran As Integer
        End Class
        Public Class BASS_ASIO_CHANNELINFO
            Public group, format As Integer
            Public name As String
        End Class

        ''' <summary>Feeds a BASS channel to an ASIO device; there is none here, so nothing starts.</summary>
        Public Class BassAsioHandler
            Implements IDisposable
            Public BufferSize As Integer
            Public Sub New(device As Integer, channels As Integer)
            End Sub
            Public Function AssignOutputChannel(handle As Integer) As Boolean
                Return Fail(BASSError.BASS_ERROR_DEVICE) <> 0
            End Function
            Public Function Pause(paused As Boolean) As Boolean
                Return Fail(BASSError.BASS_ERROR_DEVICE) <> 0
            End Function
            Public Function [Stop]() As Boolean
                Return Fail(BASSError.BASS_ERROR_DEVICE) <> 0
            End Function
            Public Sub Dispose() Implements IDisposable.Dispose
            End Sub
        End Class

        ' No ASIO driver here.
        Public Shared Function BASS_ASIO_GetDeviceInfos() As BASS_ASIO_DEVICEINFO()
            Return New BASS_ASIO_DEVICEINFO() {}
        End Function
        Public Shared Function BASS_ASIO_Init(device As Integer, flags As Object) As Boolean
            Return Fail(BASSError.BASS_ERROR_DEVICE) <> 0
        End Function
        Public Shared Function BASS_ASIO_Free() As Boolean
            Return Fail(BASSError.BASS_ERROR_INIT) <> 0
        End Function
        Public Shared Function BASS_ASIO_SetDevice(device As Integer) As Boolean
            Return Fail(BASSError.BASS_ERROR_DEVICE) <> 0
        End Function
        Public Shared Function BASS_ASIO_GetInfo() As BASS_ASIO_INFO
            lastError = BASSError.BASS_ERROR_INIT
            Return Nothing
        End Function
        Public Shared Function BASS_ASIO_ChannelGetInfo(input As Boolean, channel As Integer) As BASS_ASIO_CHANNELINFO
            lastError = BASSError.BASS_ERROR_INIT
            Return Nothing
        End Function
        Public Shared Function BASS_ASIO_ChannelIsActive(input As Boolean, channel As Integer) As BASSASIOActive
            Return BASSASIOActive.BASS_ASIO_ACTIVE_DISABLED
        End Function
        Public Shared Function BASS_ASIO_ChannelSetVolume(input As Boolean, channel As Integer, volume As Single) As Boolean
            Return Fail(BASSError.BASS_ERROR_INIT) <> 0
        End Function
        Public Shared Function BASS_ASIO_ControlPanel() As Boolean
            Return Fail(BASSError.BASS_ERROR_INIT) <> 0
        End Function
    End Class

    Public NotInheritable Class BassWasapi
        <Flags> Public Enum BASSWASAPIInit As Integer
            BASS_WASAPI_SHARED = 0
            BASS_WASAPI_EXCLUSIVE = 1
            BASS_WASAPI_AUTOFORMAT = 2
            BASS_WASAPI_EVENT = &H10
        End Enum
        Public Enum BASSWASAPIFormat As Integer
            BASS_WASAPI_FORMAT_UNKNOWN = -1
            BASS_WASAPI_FORMAT_FLOAT = 0
        End Enum
        Public Class BASS_WASAPI_DEVICEINFO
            Public Name, id As String
            Public IsEnabled, IsOutput As Boolean
        End Class
        Public Class BASS_WASAPI_INFO
            Public freq, chans As Integer
        End Class

        ' No WASAPI here (it is a Windows audio interface).
        Public Shared Function BASS_WASAPI_GetDeviceInfos() As BASS_WASAPI_DEVICEINFO()
            Return New BASS_WASAPI_DEVICEINFO() {}
        End Function
        Public Shared Function BASS_WASAPI_CheckFormat(device As Integer, freq As Integer, chans As Integer, flags As BASSWASAPIInit) As BASSWASAPIFormat
            lastError = BASSError.BASS_ERROR_WASAPI
            Return BASSWASAPIFormat.BASS_WASAPI_FORMAT_UNKNOWN
        End Function
        Public Shared Function BASS_WASAPI_Init_Unmanaged(device As Integer, freq As Integer, chans As Integer, flags As Integer, buffer As Single, period As Single) As Boolean
            Return Fail(BASSError.BASS_ERROR_WASAPI) <> 0
        End Function
        Public Shared Function BASS_WASAPI_SetChannel_Unmanaged(handle As Integer) As Boolean
            Return Fail(BASSError.BASS_ERROR_INIT) <> 0
        End Function
        Public Shared Function BASS_WASAPI_GetInfo() As BASS_WASAPI_INFO
            lastError = BASSError.BASS_ERROR_INIT
            Return Nothing
        End Function
        Public Shared Function BASS_WASAPI_Start() As Boolean
            Return Fail(BASSError.BASS_ERROR_INIT) <> 0
        End Function
        Public Shared Function BASS_WASAPI_Stop(reset As Boolean) As Boolean
            Return Fail(BASSError.BASS_ERROR_INIT) <> 0
        End Function
        Public Shared Function BASS_WASAPI_IsStarted() As Boolean
            Return False
        End Function
        Public Shared Function BASS_WASAPI_Free() As Boolean
            Return Fail(BASSError.BASS_ERROR_INIT) <> 0
        End Function
    End Class

    Public NotInheritable Class BassWma
        <Flags> Public Enum BASSWMAEncode As Integer
            BASS_WMA_ENCODE_DEFAULT = 0
            BASS_WMA_ENCODE_STANDARD = &H2000
            BASS_WMA_ENCODE_PRO = &H4000
            BASS_WMA_ENCODE_RATES_VBR = &H10000
            BASS_SAMPLE_FLOAT = &H100
        End Enum

        ' Windows Media is not installed here.
        Public Shared Function BASS_WMA_StreamCreateFile(file As String, offset As Long, length As Long, flags As BASSFlag) As Integer
            Return Fail(BASSError.BASS_ERROR_WMA)
        End Function
        Public Shared Function BASS_WMA_EncodeGetRates(freq As Integer, chans As Integer, flags As BASSWMAEncode) As Integer()
            lastError = BASSError.BASS_ERROR_WMA
            Return Nothing
        End Function
        Public Shared Function BASS_WMA_EncodeOpenFile(freq As Integer, chans As Integer, flags As BASSWMAEncode, bitrate As Integer, file As String) As Integer
            Return Fail(BASSError.BASS_ERROR_WMA)
        End Function
        Public Shared Function BASS_WMA_EncodeWrite(handle As Integer, buffer As Object, length As Integer) As Boolean
            Return Fail(BASSError.BASS_ERROR_HANDLE) <> 0
        End Function
        Public Shared Function BASS_WMA_EncodeClose(handle As Integer) As Boolean
            Return Fail(BASSError.BASS_ERROR_HANDLE) <> 0
        End Function
    End Class

    Public NotInheritable Class BassEnc
        <Flags> Public Enum BASSEncode As Integer
            BASS_ENCODE_DEFAULT = 0
            BASS_ENCODE_NOHEAD = 1
            BASS_ENCODE_FP_16BIT = 4
            BASS_ENCODE_FP_24BIT = 6
            BASS_ENCODE_PCM = &H40
            BASS_UNICODE = &H80000000
        End Enum

        ' No command-line encoder is started here. With BASS_ENCODE_PCM the samples the channel hands
        ' out are written to the file cmdline names: a WAV file (raw PCM with BASS_ENCODE_NOHEAD),
        ' 16-bit, or 24-bit with BASS_ENCODE_FP_24BIT.
        Public Shared Function BASS_Encode_Start(handle As Integer, cmdline As String, flags As BASSEncode, proc As Object, user As IntPtr) As Integer
            If (flags And BASSEncode.BASS_ENCODE_PCM) = 0 Then Return Fail(BASSError.BASS_ERROR_NOTAVAIL)
            SyncLock engineLock
                Dim ch = GetChannel(handle)
                If ch Is Nothing Then Return 0
                Try
                    ' Each start stores its encoder in the channel's single Encoder field, so a
                    ' second start on the same channel takes the place of the first, unlike
                    ' BASSenc, which can run several encoders on one channel. The proc and user
                    ' arguments are never used, so no callback receives the encoded data.
                    ch.Encoder = New PcmEncoder(NewHandle(), ch, cmdline, If((flags And BASSEncode.BASS_ENCODE_FP_24BIT) = BASSEncode.BASS_ENCODE_FP_24BIT, 3, 2), (flags And BASSEncode.BASS_ENCODE_NOHEAD) = 0)
                Catch ex As Exception
                    Return Fail(BASSError.BASS_ERROR_CREATE)
                End Try
                lastError = BASSError.BASS_OK
                Return ch.Encoder.Handle
            End SyncLock
        End Function
        Public Shared Function BASS_Encode_Stop(handle As Integer) As Boolean
            SyncLock engineLock
                ' This stub looks the handle up only among encoder handles, so passing a channel
                ' handle fails with BASS_ERROR_HANDLE, unlike BASSenc, where a channel handle
                ' stops every encoder on that channel.
                Dim ch = channels.Values.FirstOrDefault(Function(c) c.Encoder IsNot Nothing AndAlso c.Encoder.Handle = handle)
                If ch Is Nothing Then Return Fail(BASSError.BASS_ERROR_HANDLE) <> 0
                ch.Encoder.Close()
                ch.Encoder = Nothing
                Return Ok()
            End SyncLock
        End Function
    End Class

    Public NotInheritable Class BassWinamp
        Public Shared LoadedPlugins As New List(Of WinampPluginInfo)

        ' Winamp input plug-ins are Windows DLLs: none loads here.
        Public Shared Function GetSupportedExtensions() As String()
            Return New String() {}
        End Function
        Public Shared Function AddPlugin(file As String) As Boolean
            lastError = BASSError.BASS_ERROR_NOTAVAIL
            Return False
        End Function
        Public Shared Sub ConfigPlugin(plugin As WinampPluginInfo)
            lastError = BASSError.BASS_ERROR_NOTAVAIL
        End Sub
        Public Shared Function BASS_WINAMP_StreamCreate(file As String, flags As BASSFlag) As Integer
            Return Fail(BASSError.BASS_ERROR_NOTAVAIL)
        End Function
    End Class

    Public NotInheritable Class BassWaDsp
        Public Class WINAMP_DSP
            Public ModuleCount As Integer
            Public ModuleNames As String() = New String() {}
            Public Description As String = ""
            Public Url As String = ""
        End Class

        ' Winamp DSP plug-ins are Windows DLLs: none loads here.
        Public Shared Function BASS_WADSP_Init(win As IntPtr) As Boolean
            Return Fail(BASSError.BASS_ERROR_NOTAVAIL) <> 0
        End Function
        Public Shared Function BASS_WADSP_Free() As Boolean
            Return Ok()
        End Function
        Public Shared Function BASS_WADSP_FindPlugins(paths As Object) As WINAMP_DSP()
            Return New WINAMP_DSP() {}
        End Function
        Public Shared Function BASS_WADSP_Load(file As String, x As Integer, y As Integer, width As Integer, height As Integer, proc As Object) As Integer
            Return Fail(BASSError.BASS_ERROR_NOTAVAIL)
        End Function
        Public Shared Function BASS_WADSP_Start(plugin As Integer, [module] As Integer, hchan As Integer) As Boolean
            Return Fail(BASSError.BASS_ERROR_HANDLE) <> 0
        End Function
        Public Shared Function BASS_WADSP_Stop(plugin As Integer) As Boolean
            Return Fail(BASSError.BASS_ERROR_HANDLE) <> 0
        End Function
        Public Shared Function BASS_WADSP_Config(plugin As Integer) As Boolean
            Return Fail(BASSError.BASS_ERROR_HANDLE) <> 0
        End Function
        Public Shared Function BASS_WADSP_GetFakeWinampWnd(plugin As Integer) As IntPtr
            lastError = BASSError.BASS_ERROR_HANDLE
            Return IntPtr.Zero
        End Function
        Public Shared Function BASS_WADSP_ChannelSetDSP(plugin As Integer, handle As Integer, priority As Integer) As Integer
            Return Fail(BASSError.BASS_ERROR_HANDLE)
        End Function
        Public Shared Function BASS_WADSP_ChannelRemoveDSP(plugin As Integer) As Boolean
            Return Fail(BASSError.BASS_ERROR_HANDLE) <> 0
        End Function
        Public Shared Function BASS_WADSP_SetSongTitle(plugin As Integer, title As String) As Boolean
            Return Fail(BASSError.BASS_ERROR_HANDLE) <> 0
        End Function
        Public Shared Function BASS_WADSP_SetFileName(plugin As Integer, file As String) As Boolean
            Return Fail(BASSError.BASS_ERROR_HANDLE) <> 0
        End Function
    End Class

End Class
