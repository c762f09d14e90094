Imports System.Security
Imports System.Threading

Namespace Media
Class DspManager
    Private Shared parentWindow As IntPtr
    Private Shared dspChainInitialised As Boolean = False
    ''' <summary>
    ''' Starts signalled when DSP is off so waiters never block; otherwise it is set only after
    ''' background loading ends.
    ''' </summary>
    Public Shared ReadOnly DspChainLoaded As New ManualResetEvent(Not Settings.PlayerSettings.Dsp.DspEnabled)
    Public Shared ReadOnly DspChain As New List(Of Dsp)

    ''' <summary>
    ''' Stays a placeholder with an empty URL unless InitialisePlugins finds HDCD.dll in a plugin
    ''' folder.
    ''' </summary>
    Public Shared HdCdDsp As New Dsp(Nothing, DspCategory.HdCd, Nothing, Nothing, Url.Empty, Nothing)
    ''' <summary>
    ''' The WinAmp DSP layer is only freed if InitialisePlugins ran and called BASS_WADSP_Init.
    ''' </summary>
    Public Shared Sub Dispose()
        If dspChainInitialised Then
            Bass.BassWaDsp.BASS_WADSP_Free()
        End If
    End Sub
    Public Shared Sub Initialise(hWnd As IntPtr)
        parentWindow = hWnd
        If Settings.PlayerSettings.Dsp.DspEnabled Then
            Task.Factory.StartNew(
                Sub()
                    Try
                        'cache information about installed versions of the plugins. Could take in the region of a second or two.
                        'Note that this system has to enumerate the files, so doing it on a background thread whilst the UI is loaded is helpful
                        InitialisePlugins()
                        'start all enabled plugins
                        For Each plugin In DspChain
                            If plugin.Enabled Then
                                ' A plugin that fails to start is logged, and the others are still started.
                                Try
                                    plugin.Start()
                                Catch ex As Exception
                                    ErrorHandler.LogError(ex)
                                End Try
                            End If
                        Next

                    Catch ex As Exception
                        'typically these will be DLL not found or method not found
                        ErrorHandler.LogError(ex)
                    Finally
                        ' Set in Finally so threads waiting on DspChainLoaded are released even
                        ' when a plugin fails to load.
                        DspChainLoaded.Set()
                    End Try
                End Sub)
        End If
    End Sub

    ''' <summary>
    ''' create instances of all the system recognised plugins. This function should be called anytime there is a chance that DspChain is requested before 
    ''' Initialise has been run or when the user changes the plugin paths setting.
    ''' </summary>
    Private Shared Sub InitialisePlugins()
        ' Every public entry point calls this, so the flag makes later calls no-ops and the chain
        ' is built once.
        If dspChainInitialised Then
            Return
        End If
        dspChainInitialised = True

        Bass.BassWaDsp.BASS_WADSP_Init(parentWindow)

        'sorted list used to drive insertion ordering of the plugins
        Dim pluginsById As New SortedList(Of String, Dsp)(StringComparer.OrdinalIgnoreCase)

        'add the inbuilt plugins, assuming no problems with their being added separately, otherwise will be 
        'duplicates with WinAmp results when inserted in dict
        pluginsById.Add(",Skip Silence", New Dsp(",Skip Silence", DspCategory.SkipSilence, Localisation.GetTranslation("EQ.msg.SilenRem", "Skip Silence"), Localisation.GetTranslation("EQ.msg.Resgwat", "Skips periods of silence within a track"), Url.Empty, Nothing))
        pluginsById.Add(",Tempo Control", New Dsp(",Tempo Control", DspCategory.Tempo, Localisation.GetTranslation("EQ.msg.TempoCtl", "Tempo Control"), Localisation.GetTranslation("EQ.msg.Plmufslow", "Playback speed controller"), Url.Empty, Nothing))
        pluginsById.Add(",Mono", New Dsp(",Mono", DspCategory.DownmixMono, Localisation.GetTranslation("EQ.msg.Mono", "Mono"), Localisation.GetTranslation("EQ.msg.Dochtomo", "Downmix channels to mono"), Url.Empty, Nothing))
        pluginsById.Add(",Stereo Enhancer", New Dsp(",Stereo Enhancer", DspCategory.StereoEnhancer, Localisation.GetTranslation("SE.msg.StEn", "Stereo Enhancer"), Localisation.GetTranslation("EQ.msg.MBSterEnh", "MB Stereo Enhancer"), Url.Empty, Nothing))
        'winamp plugins
        Dim paths As FolderLocation() = Settings.EnvironmentSettings.GetCustomisationFolders("Plugins")
        For Each plugin In RetrievePlugins(paths)
            ' The indexer, unlike Add, overwrites an entry with the same id instead of throwing on
            ' duplicates.
            pluginsById(plugin.Id) = plugin
        Next
        'hdcd
        For Each path In paths
            Dim pluginUrl As Url = FileLocation.BuildUrl(path, "HDCD.dll")
            If Win32.NativeIO.File.Exists(pluginUrl) Then
                ' Only the first plugin folder holding HDCD.dll is used.
                HdCdDsp = New Dsp(Nothing, DspCategory.HdCd, "HDCD Decoder", "HDCD is a registered trademark of Microsoft Corporation.", pluginUrl, Nothing)
                pluginsById(HdCdDsp.Id) = HdCdDsp
                Exit For
            End If
        Next

        ' Index counts every saved state, matched or not, so ranks keep their saved positions with
        ' gaps. For saved states A, B, C where B is not installed, A gets rank 0 and C gets rank
        ' 2.
        Dim index As Integer = 0
        'order the plugins according to the preferences. Any initially disabled plugins will not be active.
        For Each state As DspState In Settings.PlayerSettings.Dsp.DspState
            Dim plugin As Dsp = Nothing
            If pluginsById.TryGetValue(state.Id, plugin) Then
                plugin.Enabled = state.Enabled
                plugin.Rank = index
                DspChain.Add(plugin)
            End If
            index += 1
        Next
        'append any plugins that weren't already there
        For Each plugin In pluginsById.Values
            ' A Rank of -1 marks a plugin that no saved state matched. These are appended in
            ' case-insensitive id order, after all saved ones.
            If plugin.Rank = -1 Then
                plugin.Rank = index
                DspChain.Add(plugin)
            End If
            index += 1
        Next
    End Sub
    Public Shared Function RetrievePlugins(paths() As FolderLocation) As List(Of Dsp)
        Dim newList As New List(Of Dsp)
        For Each params In Bass.BassWaDsp.BASS_WADSP_FindPlugins(paths)
            For i = 0 To params.ModuleCount - 1
                ' Modules without a matching name are skipped rather than indexing past the names
                ' array.
                If i < params.ModuleNames.Length Then
                    newList.Add(New Dsp(Nothing, DspCategory.WinAmp, params.ModuleNames(i), params.Description, params.Url, i))
                End If
            Next
        Next
        Return newList
    End Function
    ''' <summary>
    ''' Disabling does nothing here; enabling only makes sure the plugin list is built.
    ''' </summary>
    Public Shared Sub SetEnabled(enabled As Boolean)
        If enabled Then
            InitialisePlugins()
        End If
    End Sub
    Public Shared Sub AddPlugin(pluginId As String, dspPlugin As Plugin)
        Dim newDsp As New Dsp(pluginId, dspPlugin)
        InitialisePlugins()
        ' Ends as the plugin's position in the saved states, or the number of states if it has
        ' none.
        Dim index As Integer = 0
        'find state for this DSP
        For Each state As DspState In Settings.PlayerSettings.Dsp.DspState
            If String.Compare(state.Id, pluginId, StringComparison.OrdinalIgnoreCase) = 0 Then
                newDsp.Enabled = state.Enabled
                Exit For
            End If
            index += 1
        Next
        newDsp.Rank = index
        ' The chain holds only matched plugins, so the saved position can exceed its length; clamp
        ' to append.
        DspChain.Insert(If(index > DspChain.Count, DspChain.Count, index), newDsp)
        If newDsp.Enabled Then
            newDsp.Start()
            ' A handle of 0 means no output stream is open; the plugin is then only started.
            If Player.SoundStream.OutputStreamHandle <> 0 Then
                newDsp.AssignToStream(Player.SoundStream.OutputStreamHandle)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns clones of each entry rather than the live list.
    ''' </summary>
    Public Shared Function GetClonedDspChain() As List(Of Dsp)
        Dim clone As New List(Of Dsp)
        InitialisePlugins()
        For Each item In DspChain
            clone.Add(item.Clone())
        Next
        Return clone
    End Function
    Public Shared Sub Add(dsp As Dsp)
        InitialisePlugins()
        dsp.Enabled = True
        ' Added plugins are always enabled and placed last.
        dsp.Rank = DspChain.Count
        DspChain.Add(dsp)
        If dsp.Enabled Then
            dsp.Start()
        End If
    End Sub
End Class
End Namespace
