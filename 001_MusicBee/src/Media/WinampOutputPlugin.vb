' Hosts a native Winamp output plugin through MusicBeeBass.dll, keeping all state in shared
' fields. GetPlugins builds the list of out_*.dll files in the "Plugins" customisation folders
' once, and AddPlugin appends to that list. LoadPlugin loads the plugin named in the output
' settings and applies the saved volume. Play gives the plugin the sound stream's output handle,
' and PlayState is set by Play, Pause and Stop before or after their native calls.
Imports MusicBee.Settings
Imports System.Runtime.InteropServices
Imports System.Security

Namespace Media
Partial Class Player
    ''' <summary>
    ''' SuppressUnmanagedCodeSecurity skips the runtime's security stack walk on each call into
    ''' these native entry points.
    ''' </summary>
    <SuppressUnmanagedCodeSecurity()>
    Public Class WinampOutputPlugin

        ''' <summary>
        ''' Every import uses Cdecl with Unicode strings, and Boolean results and arguments are
        ''' marshalled as a single byte.
        ''' </summary>
        <DllImport("MusicBeeBass.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)> _
        Private Shared Function WINAMP_LoadPlugin(ByVal bassDll As String, ByVal pluginDll As String, _
                                                  ByVal hWnd As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
        End Function

        <DllImport("MusicBeeBass.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)> _
        Private Shared Sub WINAMP_Config(ByVal parentHandle As IntPtr)
        End Sub

        <DllImport("MusicBeeBass.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)> _
        Private Shared Sub WINAMP_ClosePlugin()
        End Sub

        <DllImport("MusicBeeBass.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)> _
        Private Shared Sub WINAMP_SetVolume(ByVal value As Double)
        End Sub

        <DllImport("MusicBeeBass.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)> _
        Private Shared Function WINAMP_Play(streamHandle As Integer, sampleRate As Integer, numChannels As Integer, bitsPerSample As Integer) As <MarshalAs(UnmanagedType.U1)> Boolean
        End Function

        <DllImport("MusicBeeBass.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)> _
        Private Shared Sub WINAMP_Pause(<MarshalAs(UnmanagedType.U1)> ByVal paused As Boolean)
        End Sub

        <DllImport("MusicBeeBass.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)> _
        Private Shared Sub WINAMP_Stop(<MarshalAs(UnmanagedType.U1)> ByVal hardStop As Boolean)
        End Sub

        <DllImport("MusicBeeBass.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)> _
        Private Shared Sub WINAMP_Reset()
        End Sub

        <DllImport("MusicBeeBass.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)> _
        Private Shared Sub WINAMP_Seek(ByVal ms As Integer)
        End Sub

        <DllImport("MusicBeeBass.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)> _
        Private Shared Sub WINAMP_WaitForEndOfPlayback()
        End Sub

        ''' <summary>
        ''' Set only by LoadPlugin and cleared by ClosePlugin. It guards ClosePlugin and SetVolume,
        ''' but not Play, Pause, Stop or the other pass-through calls.
        ''' </summary>
        Public Shared IsPluginLoaded As Boolean = False
        ''' <summary>
        ''' Stays Nothing until GetPlugins first runs. AddPlugin reads Count directly, so GetPlugins
        ''' must be called before it.
        ''' </summary>
        Public Shared LoadedPlugins As List(Of Bass.WinampPluginInfo) = Nothing
        Public Shared PlayState As PlayState = Media.PlayState.Stopped

        ''' <summary>
        ''' The folder scan runs only once, and later calls return the cached list. An exception
        ''' ends the scan quietly and keeps the plugins already added. The display name is the
        ''' ProductName, else the FileDescription, else the file name without its extension.
        ''' </summary>
        Public Shared Function GetPlugins() As List(Of Bass.WinampPluginInfo)
            If LoadedPlugins Is Nothing Then
                LoadedPlugins = New List(Of Bass.WinampPluginInfo)
                Try

                    For Each di In EnvironmentSettings.GetCustomisationFolders("Plugins")
                        For Each fileUrl In Win32.NativeIO.Directory.EnumerateUrls(di, "out_*.dll", Win32.DirectorySearchOption.TopDirectoryOnly, False)
                            Dim versionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(fileUrl)
                            LoadedPlugins.Add(New Bass.WinampPluginInfo(0, CStr(fileUrl), If(String.IsNullOrEmpty(versionInfo.ProductName), If(String.IsNullOrEmpty(versionInfo.FileDescription), fileUrl.FilenameWithoutExtension, versionInfo.FileDescription), versionInfo.ProductName)))
                        Next fileUrl
                    Next di

                Catch
                End Try
            End If
            Return LoadedPlugins
        End Function

        ''' <summary>
        ''' Paths are compared ordinally and ignoring case, so "C:\P\out_a.dll" and "c:\p\OUT_A.DLL"
        ''' count as one plugin and the call returns False.
        ''' </summary>
        Public Shared Function AddPlugin(ByVal url As Url) As Boolean
            For i = 0 To LoadedPlugins.Count - 1
                If String.Compare(LoadedPlugins.Item(i).Url, url, StringComparison.OrdinalIgnoreCase) = 0 Then Return False
            Next i
            Dim versionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(url)
            LoadedPlugins.Add(New Bass.WinampPluginInfo(0, url, If(String.IsNullOrEmpty(versionInfo.ProductName), If(String.IsNullOrEmpty(versionInfo.FileDescription), url.FilenameWithoutExtension, versionInfo.FileDescription), versionInfo.ProductName)))
            Return True
        End Function

        Public Shared Function LoadPlugin() As Boolean
            ' With no plugin configured, this returns False and leaves IsPluginLoaded as it was.
            If PlayerSettings.Output.PluginUrl.IsEmpty Then Return False
            IsPluginLoaded = WINAMP_LoadPlugin(EnvironmentSettings.StartupPath & "\bass.dll", PlayerSettings.Output.PluginUrl, parentWindowHandle)
            ' The volume is pushed only after a successful load, because SetVolume ignores calls
            ' while nothing is loaded.
            If IsPluginLoaded Then WINAMP_SetVolume(PlayerSettings.Volume)
            Return IsPluginLoaded
        End Function

        Public Shared Sub ClosePlugin()
            If Not IsPluginLoaded Then Return
            ' Playback gets a soft stop (hardStop False) before the plugin is closed.
            WINAMP_Stop(False)
            WINAMP_ClosePlugin()
            IsPluginLoaded = False
        End Sub

        Public Shared Sub Config(ByVal owner As Form)
            WINAMP_Config(owner.Handle)
        End Sub

        Public Shared Sub SetVolume(ByVal value As Double)
            If IsPluginLoaded Then WINAMP_SetVolume(value)
        End Sub

        Public Shared Function Play(ByVal sampleRate As Integer, ByVal channelCount As Integer, _
                                    ByVal bitsPerSample As Integer) As Boolean
            ' If the plugin refuses the stream, PlayState falls back to Stopped instead of staying
            ' Playing.
            If Not WINAMP_Play(SoundStream.OutputStreamHandle, sampleRate, channelCount, bitsPerSample) Then
                PlayState = Media.PlayState.Stopped
                Return False
            End If
            PlayState = Media.PlayState.Playing
            Return True
        End Function

        Public Shared Sub Pause(ByVal paused As Boolean)
            ' The state is recorded before the native call, and the same call resumes (False) or
            ' pauses (True).
            PlayState = If(paused, Media.PlayState.Paused, Media.PlayState.Playing)
            WINAMP_Pause(paused)
        End Sub

        Public Shared Sub [Stop](ByVal hardStop As Boolean)
            PlayState = Media.PlayState.Stopped
            WINAMP_Stop(hardStop)
        End Sub

        Public Shared Sub Reset()
            WINAMP_Reset()
        End Sub

        ''' <summary>
        ''' The jump position is passed to the plugin in milliseconds.
        ''' </summary>
        Public Shared Sub SetJumpPosition(ByVal ms As Integer)
            WINAMP_Seek(ms)
        End Sub

        Public Shared Sub WaitForEndOfPlayback()
            WINAMP_WaitForEndOfPlayback()
        End Sub

    End Class
End Class
End Namespace
