' Keeps the process-wide list of DSP slots: built-in effects, plugins found in the "Plugins"
' folders, an optional HDCD decoder and plugins registered at run time. EnsureLoaded builds the
' list once, placing slots in the order of the saved DspStates and appending the rest. Each
' accessor calls EnsureLoaded first. When DSP is active, Initialize loads the slots and starts the
' enabled ones on a background task, and LoadedSignal is set when that task ends, whether or not
' it fails.
Imports System.Threading

Friend NotInheritable Class PluginRegistry
	''' <summary>
	''' Starts signalled when no DSP is active, because Initialize then starts no task to set it.
	''' </summary>
	Public Shared ReadOnly LoadedSignal As New ManualResetEvent(Not AppSettings.AudioProcessingSettings.HasActiveDsp())
	Public Shared ReadOnly Plugins As New List(Of DspSlot)
	''' <summary>
	''' EnsureLoaded replaces this default slot, whose path is FilePath2.Empty, only when HDCD.dll
	''' is found.
	''' </summary>
	Public Shared HdcdPlugin As New DspSlot(Nothing, DspKind.Hdcd, Nothing, Nothing, FilePath2.Empty, 0)
	Private Shared hostHandle As IntPtr
	Private Shared isLoaded As Boolean = False

	Public Shared Sub ShutdownPlugins()
		' xds is called only if loading has run.
		If PluginRegistry.isLoaded Then
			DiscApi.PluginHost.xds()
		End If
	End Sub

	Public Shared Sub Initialize(handle As IntPtr)
		PluginRegistry.hostHandle = handle
		If AppSettings.AudioProcessingSettings.HasActiveDsp() Then
			' Exceptions in the task are swallowed. Finally sets the signal, so anything waiting
			' on LoadedSignal is released even if loading throws.
			Task.Factory.StartNew(Sub()
									  Try
										  PluginRegistry.EnsureLoaded()
										  For Each slot As DspSlot In PluginRegistry.Plugins
											  If slot.abyh Then
												  slot.Start()
											  End If
										  Next
									  Catch
									  Finally
										  PluginRegistry.LoadedSignal.Set()
									  End Try
								  End Sub)
		End If
	End Sub

	Public Shared Sub EnsureLoaded()
		If Not PluginRegistry.isLoaded Then
			' Set before the work, so a later call returns at once even if loading below throws.
			PluginRegistry.isLoaded = True
			DiscApi.PluginHost.xdu(PluginRegistry.hostHandle)
			' Keys are compared case-insensitively. A plugin added below under an equal abyc key
			' replaces the entry already there.
			Dim slots As New SortedList(Of String, DspSlot)(StringComparer.OrdinalIgnoreCase) From {
				{",Skip Silence", New DspSlot(",Skip Silence", DspKind.SkipSilence, Localiser.GetText("EQ.msg.SilenRem", "Skip Silence"), Localiser.GetText("EQ.msg.Resgwat", "Skips periods of silence within a track"), FilePath2.Empty, 0)},
				{",Tempo Control", New DspSlot(",Tempo Control", DspKind.TempoControl, Localiser.GetText("EQ.msg.TempoCtl", "Tempo Control"), Localiser.GetText("EQ.msg.Plmufslow", "Playback speed controller"), FilePath2.Empty, 0)},
				{",Mono", New DspSlot(",Mono", DspKind.Mono, Localiser.GetText("EQ.msg.Mono", "Mono"), Localiser.GetText("EQ.msg.Dochtomo", "Downmix channels to mono"), FilePath2.Empty, 0)},
				{",Stereo Enhancer", New DspSlot(",Stereo Enhancer", DspKind.StereoEnhancer, Localiser.GetText("SE.msg.StEn", "Stereo Enhancer"), Localiser.GetText("EQ.msg.MBSterEnh", "MB Stereo Enhancer"), FilePath2.Empty, 0)}
			}
			Dim folders As FolderPath() = AppEnvironment.GetFolders("Plugins")
			For Each plugin As DspSlot In PluginRegistry.BuildPlugins(folders)
				slots(plugin.abyc) = plugin
			Next
			' Only the first folder that contains HDCD.dll is used.
			For Each folder As FolderPath In folders
				Dim hdcdPath As FilePath2 = TempFiles.ResolveFile(folder, "HDCD.dll")
				If FileServices.FileServices.FileService.ypv(hdcdPath) Then
					PluginRegistry.HdcdPlugin = New DspSlot(Nothing, DspKind.Hdcd, "HDCD Decoder", "HDCD is a registered trademark of Microsoft Corporation.", hdcdPath, 0)
					slots(PluginRegistry.HdcdPlugin.abyc) = PluginRegistry.HdcdPlugin
					Exit For
				End If
			Next
			' position advances for every DspStates entry, matched or not. With states [A, X, B]
			' and no slot for X, A gets 0, B gets 2, and position is 3 when the leftover slots
			' start.
			Dim position As Integer = 0
			Dim found As DspSlot = Nothing
			For Each state As FlaggedName In AppSettings.AudioProcessingSettings.DspStates
				If (slots.TryGetValue(state.acra, found)) Then
					found.abyh = state.acrb
					found.abyi = position
					PluginRegistry.Plugins.Add(found)
				End If
				position = position + 1
			Next
			' Slots whose abyi is still -1 were not placed above, and they are appended in key
			' order. position also advances for slots already placed, so leftover numbers can
			' skip.
			For Each remaining As DspSlot In slots.Values
				If (remaining.abyi = -1) Then
					remaining.abyi = position
					PluginRegistry.Plugins.Add(remaining)
				End If
				position = position + 1
			Next
		End If
	End Sub

	Public Shared Function BuildPlugins(folders As FolderPath()) As List(Of DspSlot)
		Dim result As New List(Of DspSlot)
		For Each descriptor As DiscApi.PluginHost.PluginDescriptor In DiscApi.PluginHost.xdr(folders)
			Dim index As Integer = 0
			' One slot is made per index from 0 to xel-1, skipping any index beyond xem's length.
			' With xel 3 and xem of length 2, only slots 0 and 1 are made.
			Dim lastIndex As Integer = descriptor.xel - 1
			While index <= lastIndex
				If (index < descriptor.xem.Length) Then result.Add(New DspSlot(Nothing, DspKind.Plugin, descriptor.xem(index), descriptor.xej, descriptor.xek, index))
				index = index + 1
			End While
		Next
		Return result
	End Function

	Public Shared Sub EnsureLoadedIf(load As Boolean)
		If load Then
			PluginRegistry.EnsureLoaded()
		End If
	End Sub

	Public Shared Sub RegisterPlugin(name As String, host As PluginHost2)
		Dim slot As DspSlot = New DspSlot(name, host)
		PluginRegistry.EnsureLoaded()
		Dim position As Integer = 0
		' If the name is not in DspStates, position ends at the DspStates count and abyh is left
		' unchanged.
		For Each state As FlaggedName In AppSettings.AudioProcessingSettings.DspStates
			If String.Compare(state.acra, name, StringComparison.OrdinalIgnoreCase) = 0 Then
				slot.abyh = state.acrb
				Exit For
			End If
			position = position + 1
		Next
		slot.abyi = position
		' The insert index is clamped to the list count, so a position past the end appends.
		PluginRegistry.Plugins.Insert(If(position > PluginRegistry.Plugins.Count, PluginRegistry.Plugins.Count, position), slot)
		If slot.abyh Then
			slot.Start()
			' When ckg.ajqy is non-zero, the new slot is also given Process with that value
			' straight away.
			If PlaybackService.ckg.ajqy <> 0 Then
				slot.Process(PlaybackService.ckg.ajqy, PlaybackService.ajhh())
			End If
		End If
	End Sub

	Public Shared Function GetPlugins() As List(Of DspSlot)
		PluginRegistry.EnsureLoaded()
		' Returns the shared list itself, so changes made by callers change the registry.
		Return PluginRegistry.Plugins
	End Function

	Public Shared Function FindPlugin(kind As DspKind) As DspSlot
		PluginRegistry.EnsureLoaded()
		Dim match As DspSlot = Nothing
		For Each slot As DspSlot In PluginRegistry.Plugins
			If slot.abyd = kind Then
				match = slot
				Exit For
			End If
		Next
		Return match
	End Function

	Public Shared Sub AddPlugin(slot As DspSlot)
		PluginRegistry.EnsureLoaded()
		' abyh is set just above, so Start always runs here.
		slot.abyh = True
		slot.abyi = PluginRegistry.Plugins.Count
		PluginRegistry.Plugins.Add(slot)
		If slot.abyh Then slot.Start()
	End Sub
End Class
