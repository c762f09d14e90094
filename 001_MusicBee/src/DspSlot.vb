' One audio effect slot in the playback chain. Each call is dispatched on DspKind to one of these:
' a native plugin through DiscApi.PluginHost, a PluginHost2 API plugin, the HDCD library, built-in
' stereo-enhancer or mono-downmix objects, or an app-level processing flag. Start marks the slot
' started, and Process attaches it to a stream handle at priority 1000 + Order. Release detaches
' it from the stream, and Stop tears it down. IsActive needs both isStarted and IsEnabled. The
' nested classes wrap native DLL exports, and each one prepares its library in a shared
' constructor before its first instance.
Imports System.Runtime.InteropServices
Imports System.Security
Imports MusicBee.Media

Friend NotInheritable Class DspSlot
    ''' <summary>
    ''' the lookup key for this slot
    ''' </summary>
    Public ReadOnly Key As String

    ''' <summary>
    ''' the kind of processing this slot performs
    ''' </summary>
    Public ReadOnly Kind As DspKind

    Public ReadOnly Name As String

    Public ReadOnly Category As String

    ''' <summary>
    ''' the file that implements the effect
    ''' </summary>
    Public SourceFile As FilePath2

    Public IsEnabled As Boolean = False

    ''' <summary>
    ''' A slot whose Order was never assigned is attached at priority 1000 + (−1) = 999.
    ''' </summary>
    Public Order As Integer = -1

    ''' <summary>
    ''' Reset to Unknown when the HDCD slot is released.
    ''' </summary>
    Public DetectedFormat As AudioFormat2 = AudioFormat2.Unknown

    ''' <summary>
    ''' Zero means no native plugin is loaded yet. Start loads one only while this is zero.
    ''' </summary>
    Private pluginHandle As Integer = 0
    Private ReadOnly pluginParameter As Integer = 0
    Private ReadOnly apiHost As PluginHost2
    Private apiStream As Integer
    Private hdcdHandle As IntPtr
    Private isStarted As Boolean = False
    Private enhancer As StereoEnhancer = Nothing
    Private downmixer As MonoDownmixer = Nothing

    Public Sub New(slotKey As String, slotKind As DspKind, slotName As String, slotCategory As String, file As FilePath2, Optional parameter As Integer = 0)
        Kind = slotKind
        Key = If(slotKey, file.GetFileName() & "," & slotName)
        Name = slotName
        Category = slotCategory
        pluginParameter = parameter
        SourceFile = file
    End Sub

    ''' <summary>
    ''' The name, category and source file are all read from the host using the key.
    ''' </summary>
    Public Sub New(slotKey As String, host As PluginHost2)
        Kind = DspKind.ApiPlugin
        apiHost = host
        Key = slotKey
        Name = host.dbu(slotKey)
        Category = host.dbv(slotKey)
        SourceFile = New FilePath2(host.dbw(slotKey))
    End Sub

    Public Function GetStatus() As IntPtr
        Return DiscApi.PluginHost.xdt(pluginHandle)
    End Function

    Public Function IsActive() As Boolean
        ' Start never checks IsEnabled, so a started but disabled slot still reports inactive.
        Return isStarted AndAlso IsEnabled
    End Function

    Public Function Clone() As DspSlot
        ' MemberwiseClone copies fields shallowly, so the copy holds the same handles, host and
        ' helper-object references as the original.
        Return DirectCast(MemberwiseClone(), DspSlot)
    End Function

    ''' <summary>
    ''' start the effect
    ''' </summary>
    Public Sub Start()
        ' The guard makes repeated Start calls do nothing until Stop clears isStarted.
        If Not isStarted Then
            Select Case Kind
                Case DspKind.WinampPlugin
                    ' The native plugin is loaded and configured through the UI thread. A handle
                    ' kept from an earlier start is reused, and isStarted is set only once a
                    ' non-zero handle exists.
                    Program.InvokeOnUi(New MethodInvoker(Sub()
                                                             If pluginHandle = 0 Then
                                                                 pluginHandle = DiscApi.PluginHost.xdv(CStr(SourceFile), 10, 10, 100, 100, Nothing)
                                                             End If
                                                             If pluginHandle <> 0 Then
                                                                 isStarted = True
                                                                 DiscApi.PluginHost.xeh(pluginHandle, pluginParameter, 0)
                                                             End If
                                                         End Sub))
                ' These kinds only set the flag, because their native objects are created lazily
                ' on the first Process call.
                Case DspKind.StereoEnhancer, DspKind.MonoDownmix
                    isStarted = True
                Case DspKind.ApiPlugin
                    isStarted = apiHost.dbx(Key)
                Case DspKind.Hdcd
                    ' Any failure while preparing or initialising HDCD leaves the slot both
                    ' disabled and not started.
                    Try
                        FileServices.yfw(CStr(SourceFile))
                        isStarted = HdcdNative.DspInitialise(AppEnvironment.adjg)
                    Catch
                        IsEnabled = False
                        isStarted = False
                    End Try
                Case DspKind.SoundProcessing
                    isStarted = True
                    ' Sets the processing flag that Stop clears again.
                    AppSettings.AudioProcessingSettings.aear = True
            End Select
        End If
    End Sub

    ''' <summary>
    ''' stop the effect
    ''' </summary>
    Public Sub [Stop]()
        ' The Hdcd and Equaliser kinds do no teardown here; only the flag is cleared. A native
        ' plugin's handle is kept, so a later Start reuses it.
        If isStarted Then
            Select Case Kind
                Case DspKind.WinampPlugin
                    DiscApi.PluginHost.xei(pluginHandle)
                Case DspKind.ApiPlugin
                    apiHost.dby(Key)
                Case DspKind.StereoEnhancer
                    If enhancer IsNot Nothing Then
                        enhancer.Free()
                        enhancer = Nothing
                    End If
                Case DspKind.MonoDownmix
                    If downmixer IsNot Nothing Then
                        downmixer.Free()
                        downmixer = Nothing
                    End If
                Case DspKind.SoundProcessing
                    AppSettings.AudioProcessingSettings.aear = False
            End Select
            isStarted = False
        End If
    End Sub

    Public Sub Apply()
        ' For a native plugin, Apply starts the slot first if needed. Kinds other than native and
        ' API plugins ignore Apply.
        Select Case Kind
            Case DspKind.WinampPlugin
                If Not isStarted Then
                    Start()
                End If
                DiscApi.PluginHost.xdq(pluginHandle)
            Case DspKind.ApiPlugin
                apiHost.dbz(Key)
        End Select
    End Sub

    Public Sub ClearStates()
        ' Drops the helper objects without calling Free, unlike Stop. The next Process call then
        ' creates new ones.
        enhancer = Nothing
        downmixer = Nothing
    End Sub

    Public Function Process(handle As Integer, file As MediaFile) As Boolean
        Dim result As Boolean
        ' HDCD does no per-call work here; it is attached through StartNative instead. A Nothing
        ' file sends an empty title and FilePath2.Empty, which blanks the plugin's text
        ' parameters.
        If Kind = DspKind.Hdcd Then
            result = True
        ElseIf file Is Nothing Then
            result = Process(handle, "", FilePath2.Empty)
        Else
            result = Process(handle, file.GetTagValue(TagCode.ArtistAndTitle), file.Path)
        End If
        Return result
    End Function

    Public Function Process(handle As Integer, title As String, file As FilePath2) As Boolean
        ' Native and API plugins return their host's result; every other kind returns True.
        ' Priority is 1000 + Order, so Order 3 attaches at 1003.
        Select Case Kind
            Case DspKind.StereoEnhancer
                ' The enhancer is created once for the first stream handle it is given. Later
                ' calls reuse it, even with another handle, until Stop or ClearStates drops it.
                If enhancer Is Nothing Then
                    enhancer = New StereoEnhancer(handle, Order)
                End If
                ' The width coefficient is pushed on every call, so a changed setting takes effect
                ' on the next Process.
                StereoEnhancer.DspStereoEnhancerSetWideCoeff(AppSettings.AudioProcessingSettings.aeal)
            Case DspKind.MonoDownmix
                If downmixer Is Nothing Then
                    downmixer = New MonoDownmixer(handle, Order)
                End If
            Case DspKind.WinampPlugin
                SetTextParameters(title, file)
                Return DiscApi.PluginHost.xdp(pluginHandle, handle, 1000 + Order) <> 0
            Case DspKind.Equaliser
                PlaybackService.ajip()
            Case DspKind.ApiPlugin
                ' The stream handle is stored so that Release can detach the API plugin from the
                ' same stream.
                apiStream = handle
                Return apiHost.dca(Key, handle, 1000 + Order)
        End Select
        Return True
    End Function

    Public Sub StartNative(handle As Integer)
        ' Stores the HDCD instance for the stream so that Release can free it.
        hdcdHandle = HdcdNative.DspStart(handle)
    End Sub

    Public Sub SetTextParameters(text As String, file As FilePath2)
        ' With no file, both parameters are blanked and the given text is ignored.
        If file.IsEmpty() Then
            DiscApi.PluginHost.xeg(pluginHandle, "")
            DiscApi.PluginHost.xef(pluginHandle, "")
            Return
        End If
        DiscApi.PluginHost.xeg(pluginHandle, text)
        DiscApi.PluginHost.xef(pluginHandle, CStr(file))
    End Sub

    Public Sub Release()
        Select Case Kind
            Case DspKind.StereoEnhancer, DspKind.MonoDownmix
                ' For these kinds, Stop frees the native object and also clears isStarted.
                [Stop]()
            Case DspKind.WinampPlugin
                DiscApi.PluginHost.xdo(pluginHandle)
            Case DspKind.ApiPlugin
                apiHost.dcb(Key, apiStream)
            Case DspKind.Hdcd
                ' Frees only a slot that was attached, then clears the handle so that a second
                ' Release does nothing.
                If hdcdHandle <> IntPtr.Zero Then
                    HdcdNative.DspFree(hdcdHandle)
                    hdcdHandle = IntPtr.Zero
                    DetectedFormat = AudioFormat2.Unknown
                End If
            Case DspKind.Equaliser
                PlaybackService.ajiq()
        End Select
    End Sub

    ''' <summary>
    ''' returns the detected high definition format
    ''' </summary>
    Public Function DetectFormat(position As Integer) As AudioFormat2
        ' Returns Unknown unless the slot is active. An exception from the native call also gives
        ' Unknown. The native integer is cast straight to AudioFormat2.
        If isStarted AndAlso IsEnabled Then
            Try
                Return CType(HdcdNative.HdcdDetect(position), AudioFormat2)
            Catch
            End Try
        End If
        Return AudioFormat2.Unknown
    End Function

    <SuppressUnmanagedCodeSecurity>
    Private NotInheritable Class StereoEnhancer
        Private ReadOnly streamHandle As Integer
        Private ReadOnly dspHandle As Integer

        <DllImport("MusicBeeBass.dll", EntryPoint:="DSP_StereoEnhancer_Load", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function Load(<MarshalAs(UnmanagedType.LPWStr)> path As String) As <MarshalAs(UnmanagedType.U1)> Boolean
        End Function

        <DllImport("MusicBeeBass.dll", EntryPoint:="DSP_StereoEnhancer_Initialise", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function Initialise(handle As Integer, priority As Integer) As Integer
        End Function

        <DllImport("MusicBeeBass.dll", EntryPoint:="DSP_StereoEnhancer_SetWideCoeff", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Sub DspStereoEnhancerSetWideCoeff(coefficient As Double)
        End Sub

        ''' <summary>
        ''' Runs once, before the first instance: it calls FileServices.yfw on the DLL path and then
        ''' Load.
        ''' </summary>
        Shared Sub New()
            FileServices.yfw(AppEnvironment.MusicBeeBassDllPath)
            Load(AppEnvironment.adjg)
        End Sub

        Public Sub New(handle As Integer, priority As Integer)
            streamHandle = handle
            dspHandle = Initialise(handle, priority)
        End Sub

        Public Function Free() As Boolean
            ' Detaches the DSP using both the stream and the DSP handles saved by the constructor.
            Return DiscApi.xbs(streamHandle, dspHandle)
        End Function
    End Class

    <SuppressUnmanagedCodeSecurity>
    Private NotInheritable Class HdcdNative
        <DllImport("HDCD.dll", EntryPoint:="DSP_Initialise", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function DspInitialise(<[In]> <MarshalAs(UnmanagedType.LPWStr)> path As String) As Boolean
        End Function

        <DllImport("HDCD.dll", EntryPoint:="HDCD_Detect", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function HdcdDetect(position As Integer) As Integer
        End Function

        <DllImport("HDCD.dll", EntryPoint:="DSP_Start", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function DspStart(handle As Integer) As IntPtr
        End Function

        <DllImport("HDCD.dll", EntryPoint:="DSP_Free", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Sub DspFree(handle As IntPtr)
        End Sub
    End Class

    <SuppressUnmanagedCodeSecurity>
    Private NotInheritable Class MonoDownmixer
        Private ReadOnly streamHandle As Integer
        Private ReadOnly dspHandle As Integer

        <DllImport("MusicBeeBass.dll", EntryPoint:="DSP_DownmixMono_Load", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function Load(<MarshalAs(UnmanagedType.LPWStr)> path As String) As <MarshalAs(UnmanagedType.U1)> Boolean
        End Function

        <DllImport("MusicBeeBass.dll", EntryPoint:="DSP_DownmixMono_Initialise", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function Initialise(handle As Integer, priority As Integer) As Integer
        End Function

        ''' <summary>
        ''' Runs once, before the first instance: it calls FileServices.yfw on the DLL path and then
        ''' Load.
        ''' </summary>
        Shared Sub New()
            FileServices.yfw(AppEnvironment.MusicBeeBassDllPath)
            Load(AppEnvironment.adjg)
        End Sub

        Public Sub New(handle As Integer, priority As Integer)
            streamHandle = handle
            dspHandle = Initialise(handle, priority)
        End Sub

        Public Function Free() As Boolean
            Return DiscApi.xbs(streamHandle, dspHandle)
        End Function
    End Class
End Class
