' Supports BASS-based playback with several pieces. One reads per-column levels from a stream for
' a waveform display. Others describe output and ASIO devices, and define player exceptions that
' record the last BASS error. The rest handle equaliser presets and wrap DSP effects.
' StreamLevelReader.ReadColumns works on one stream and one column range per call, writing into
' shared level and peak arrays and then setting that stream's event. EqualiserManager reads and
' writes .sde preset files in an Equaliser folder and keeps presets in a shared cache keyed by
' name without case. Dsp puts every effect category behind the same calls: Start loads or enables
' it, AssignToStream attaches it to a BASS stream, and RemoveFromStream and Stop undo those steps.
Option Explicit On

Imports System.Diagnostics.CodeAnalysis
Imports MusicBee.Win32
Imports MusicBee.Settings
Imports System.Threading
Imports System.ComponentModel
Imports System.IO
Imports System.Security
Imports System.Runtime.InteropServices
Imports Timer = System.Threading.Timer

Namespace Media

    Partial Friend Class Player

        Partial Friend NotInheritable Class StreamLevelReader
            ''' <summary>
            ''' Fractional number of level readings per display column; ReadColumns adds it to a
            ''' running position once per column.
            ''' </summary>
            Public samplesPerColumn As Double
            ''' <summary>
            ''' One average level per column, indexed by draw position.
            ''' </summary>
            Public columnLevels() As Double
            Public streams() As Player.SoundStream
            ''' <summary>
            ''' Indexed by stream, not by column; ReadColumns only ever raises an entry, never
            ''' lowers or clears it.
            ''' </summary>
            Public streamPeaks() As Double
            ''' <summary>
            ''' One event per stream, set when ReadColumns for that stream finishes.
            ''' </summary>
            Public streamDone() As ManualResetEvent
            Public peaks As Player.ColumnPeaks

            ''' <summary>
            ''' parameters must be an Object array of three boxed Integers: stream index, first
            ''' column and last column, both inclusive. A cast failure here happens before the Try,
            ''' so streamDone is not set in that case.
            ''' </summary>
            Friend Sub ReadColumns(ByVal parameters As Object)
                Dim values() As Object = DirectCast(parameters, Object())
                Dim streamIndex As Integer = DirectCast(values(0), Integer)
                Dim fromIndex As Integer = DirectCast(values(1), Integer)
                Dim toIndex As Integer = DirectCast(values(2), Integer)
                Dim samplePos As Double
                Dim filePos As Integer
                ' Holds the last reading after the inner loop, so the outer loop can also stop
                ' once BASS has returned -1.
                Dim level As Integer = Nothing

                Try
                    ' The running positions start at zero whatever fromIndex is. With fromIndex 10
                    ' and samplesPerColumn 2.5, column 10 still reads 2 samples and column 11
                    ' reads 3.
                    samplePos = 0
                    filePos = 0
                    Dim value As Double
                    For drawPos As Integer = fromIndex To toIndex
                        ' samplesPerColumn may be fractional. Truncating against the
                        ' running total carries the remainder forward: with samplesPerColumn = 2.5 the columns
                        ' take 2, 3, 2, 3 samples, so the total stays within one sample of columns
                        ' × samplesPerColumn.
                        Dim numSamples As Integer = CInt(Math.Truncate(samplesPerColumn + samplePos - filePos))
                        Dim peak As Double = 0
                        If numSamples = 0 Then
                            ' No reading is taken, so the column repeats its left neighbour's
                            ' level, whatever already sits in that slot. The peak entries are not
                            ' written for such a column.
                            columnLevels(drawPos) = If(drawPos = 0, 0, columnLevels(drawPos - 1))
                        Else
                            Dim sum As Double = 0
                            For sampleIndex As Integer = 0 To numSamples - 1
                                ' Each call reads the channel's current level. A result of -1
                                ' means BASS gave no level and ends the read early.
                                level = Bass.BASS_ChannelGetLevel(streams(streamIndex).Handle)
                                If level = -1 Then Exit For
                                ' The low 16 bits hold the left level and the high 16 bits the
                                ' right, each 0 to 32768. Both are scaled to 0..1, which is why
                                ' the column average divides by numSamples * 2.
                                value = (level And &HFFFF) / &H7FFF
                                If value > peak Then peak = value
                                sum += value
                                ' Shifting an Integer is arithmetic, so a right level of 32768
                                ' sets the sign bit and shifts to -32768; Math.Abs turns it back
                                ' into 32768.
                                value = Math.Abs(level >> 16) / &H7FFF
                                If value > peak Then peak = value
                                sum += value
                            Next

                            ' streamPeaks keeps the highest peak seen for each stream.
                            If peak > streamPeaks(streamIndex) Then streamPeaks(streamIndex) = peak
                            ' Example: numSamples = 2 with values 0.5, 0.3, 0.4 and 0.2 gives a
                            ' sum of 1.4 and a column level of 0.35.
                            columnLevels(drawPos) = sum / (numSamples * 2)
                            ' Per-column peaks are written only when a ColumnPeaks array is
                            ' attached; the level array is always written.
                            If peaks.Values IsNot Nothing Then peaks.Values(drawPos) = CSng(peak)
                            ' After a failed reading, the remaining columns in this range are left
                            ' as they were.
                            If level = -1 Then Exit For
                        End If
                        ' filePos counts the whole samples planned so far and samplePos the exact
                        ' fractional position; their difference sets the next column's count.
                        filePos += numSamples
                        samplePos += samplesPerColumn
                    Next
                    ' Return still runs the Finally block below.
                    Return

                Catch
                Finally
                    ' The event is set on every exit, including after an exception swallowed
                    ' above, so a thread waiting on streamDone(streamIndex) is released.
                    Try
                        streamDone(streamIndex).[Set]()
                    Catch
                    End Try
                End Try
            End Sub
        End Class

        ''' <summary>
        ''' Holder for the per-column peak array that ReadColumns fills when it is set.
        ''' </summary>
        Friend NotInheritable Class ColumnPeaks
            Public Values() As Single

            ''' <summary>
            ''' Copies the reference, not the array, so this object and other write into the same
            ''' Values. If other is Nothing, Values stays Nothing.
            ''' </summary>
            Public Sub New(ByVal other As Player.ColumnPeaks)
                If other IsNot Nothing Then
                    Values = other.Values
                End If
            End Sub
        End Class

        ''' <summary>
        ''' Delegate signatures used for Player's events.
        ''' </summary>
        Public Delegate Sub BufferingEndEventHandler(ByVal file As MediaFile)
        Public Delegate Sub BufferingStartEventHandler(ByVal file As MediaFile)
        Public Delegate Sub EqualiserEnableChangedEventHandler()
        Public Delegate Sub ErrorEventHandler(ByVal ex As Exception)
        Public Delegate Sub FftDataChangedEventHandler(ByVal fftData() As Double, ByVal peakFftData() As Double)
        Public Delegate Sub NextTrackTriggerEventHandler(ByVal timeListenedCountable As Boolean)
        Public Delegate Sub PlayPendingEventHandler(ByVal streamHandle As Integer)
        Public Delegate Sub PlayStartedEventHandler(ByVal file As MediaFile)
        ''' <summary>
        ''' Handlers get the old state, the new state and a temporary-pause flag, so they can react
        ''' to the transition itself.
        ''' </summary>
        Public Delegate Sub PlayStateChangedEventHandler(ByVal oldState As PlayState, ByVal newState As PlayState, ByVal temporaryPause As Boolean)
        Public Delegate Sub PlayStoppedAfterCurrentEventHandler(ByVal pendingMusicFile As MediaFile)
        Public Delegate Sub PositionChangedEventHandler()
        Public Delegate Sub ReplayGainModeChangedEventHandler()
        Public Delegate Sub StopAfterCurrentChangedEventHandler()
        Public Delegate Sub StreamClosedEventHandler()
        Public Delegate Sub StreamMetadataChangedEventHandler(ByVal file As MediaFile)
        Public Delegate Sub StreamMetadataChangingEventHandler(ByVal file As MediaFile)
        Public Delegate Sub VolumeLevelChangedEventHandler()
        Public Delegate Sub VolumeMuteChangedEventHandler()

    End Class

    ''' <summary>
    ''' Describes one audio output device. The number and name are fixed at construction, while
    ''' OutputApi and IsActive can change later.
    ''' </summary>
    Friend NotInheritable Class OutputDevice

        Public ReadOnly DeviceNumber As Integer

        Public ReadOnly Name As String

        Public OutputApi As DeviceOutputApi

        Public IsActive As Boolean



        Public Sub New(ByVal deviceNumber As Integer, ByVal name As String)

            Me.DeviceNumber = deviceNumber

            Me.Name = name

        End Sub



        ''' <summary>
        ''' Returns only the name, so anything that formats the object through ToString shows the
        ''' device name.
        ''' </summary>
        Public Overrides Function ToString() As String

            Return Me.Name

        End Function

    End Class



    ''' <summary>
    ''' Pairs an ASIO channel name with its sample bit format; both are read-only.
    ''' </summary>
    Friend Class AsioDeviceChannelInfo

        Public ReadOnly Name As String

        Public ReadOnly Format As SampleBitFormat



        Public Sub New(ByVal name As String, ByVal format As SampleBitFormat)

            Me.Name = name

            Me.Format = format

        End Sub

    End Class



    ''' <summary>
    ''' Exception for playback failures that records the BASS error code current at the moment it is
    ''' created.
    ''' </summary>
    Friend Class PlayerException

        Inherits Exception

        Public File As MediaFile

        Public ErrorCode As Bass.BASSError

        Private errorMessage As String



        Public Sub New(ByVal message As String)

            ' BASS_ErrorGetCode reports the most recent BASS call on this thread. The exception
            ' must therefore be created right after the failing call, before any other BASS call.
            Me.ErrorCode = Bass.BASS_ErrorGetCode()

            errorMessage = message

            ' Example: message "Cannot open" with code BASS_ERROR_FILEOPEN gives "Cannot open
            ' (error=BASS_ERROR_FILEOPEN)". With BASS_OK the message stays as given.
            If Me.ErrorCode <> Bass.BASSError.BASS_OK Then errorMessage &= " (error=" + ErrorCode.ToString() + ")"

        End Sub



        Public Sub New(ByVal message As String, ByVal file As MediaFile)

            Me.ErrorCode = Bass.BASS_ErrorGetCode()

            Me.File = file

            ' Unlike the single-argument constructor, this one appends the suffix even when the
            ' code is BASS_OK.
            errorMessage = message & " (error=" + ErrorCode.ToString() + ")"

        End Sub



        ''' <summary>
        ''' NotOverridable, so derived exceptions such as CdReadException report this composed text.
        ''' </summary>
        Public NotOverridable Overrides ReadOnly Property Message() As String

            Get

                Return errorMessage

            End Get

        End Property

    End Class



    ''' <summary>
    ''' Carries no data; only its type tells it apart.
    ''' </summary>
    Friend NotInheritable Class PlayStopException

        Inherits Exception

    End Class



    ''' <summary>
    ''' Uses the single-argument base constructor, so it also captures the BASS code and appends it
    ''' only when it is not BASS_OK.
    ''' </summary>
    Friend NotInheritable Class CdReadException

        Inherits PlayerException

        Public Sub New(ByVal message As String)

            MyBase.New(message)

        End Sub

    End Class



    ''' <summary>
    ''' Same error-code capture as CdReadException, through the single-argument base constructor.
    ''' </summary>
    Friend Class FileDecoderException

        Inherits PlayerException

        Public Sub New(ByVal message As String)

            MyBase.New(message)

        End Sub

    End Class



    ''' <summary>
    ''' Plain exception with a message; unlike PlayerException it records no BASS error code.
    ''' </summary>
    Friend NotInheritable Class EncoderParametersException

        Inherits Exception

        Public Sub New(ByVal message As String)

            MyBase.New(message)

        End Sub

    End Class



    ''' <summary>
    ''' GainDb holds one gain per band in dB, as read from and written to preset files. PreAmpLevel
    ''' is a linear factor, with 1.0 meaning unchanged.
    ''' </summary>
    Friend Class EqualiserSettings

        Public Name As String

        Public PreAmpLevel As Single

        Public GainDb() As Single

        Public AutoSelect As Boolean = False



        ''' <summary>
        ''' Flat ten-band preset: every gain is 0 and the pre-amp is 1.0.
        ''' </summary>
        Public Sub New()

            PreAmpLevel = 1.0F

            GainDb = New Single(9) {}

        End Sub



        Public Sub New(ByVal name As String, ByVal preAmpLevel As Single, ByVal ParamArray gainDb() As Single)

            Me.Name = name

            ' A pre-amp of 0 is treated as unset and becomes 1.0, so this constructor never stores
            ' a zero factor.
            Me.PreAmpLevel = If(preAmpLevel = 0.0F, 1.0F, preAmpLevel)

            ' The gains are copied, so later changes to the caller's array do not reach this
            ' preset. The band count follows the array: 15 values give 15 bands.
            Me.GainDb = New Single(gainDb.Length - 1) {}

            System.Array.Copy(gainDb, Me.GainDb, gainDb.Length)

        End Sub



        ''' <summary>
        ''' Deep copy of the gains. AutoSelect is not copied, so the clone has it False.
        ''' </summary>
        Public Function Clone() As EqualiserSettings

            Dim copy As New EqualiserSettings()

            copy.Name = Name

            copy.PreAmpLevel = PreAmpLevel

            copy.GainDb = New Single(GainDb.Length - 1) {}

            System.Array.Copy(GainDb, copy.GainDb, GainDb.Length)

            Return copy

        End Function

    End Class



    Friend Class EqualiserManager

        ''' <summary>
        ''' Resolved when the class is first used: the Equaliser folder sits under the startup path
        ''' in portable mode, otherwise under the application data path.
        ''' </summary>
        Public Shared SettingsFolderPath As FolderLocation = FolderLocation.BuildPath(If(EnvironmentSettings.PortableMode, EnvironmentSettings.StartupPath, EnvironmentSettings.ApplicationDataPath.ToString), "Equaliser")

        ''' <summary>
        ''' Flat presets with an empty name; GetSettings falls back to NoSettings10 whenever no
        ''' named preset is found.
        ''' </summary>
        Public Shared ReadOnly NoSettings10 As New EqualiserSettings("", 1.0F, New Single(9) {})

        Public Shared ReadOnly NoSettings15 As New EqualiserSettings("", 1.0F, New Single(14) {})

        ''' <summary>
        ''' Band centre frequencies in Hz; each of the ten doubles the one before. The counts match
        ''' the ten and fifteen gains of the flat presets.
        ''' </summary>
        Public Shared ReadOnly Bands10() As Single = {31.25F, 62.5F, 125.0F, 250.0F, 500.0F, 1000.0F, 2000.0F, 4000.0F, 8000.0F, 16000.0F}

        Public Shared ReadOnly Bands15() As Single = {31.25F, 49.2F, 77.5F, 122.0F, 192.3F, 302.9F, 477.0F, 751.3F, 1183.3F, 1863.7F, 2935.3F, 4623.1F, 7281.4F, 11468.3F, 18062.5F}

        ''' <summary>
        ''' Preset returned for the auto-select name; its gains are flat, and the shared constructor
        ''' sets its flag and name.
        ''' </summary>
        Public Shared ReadOnly AutoSelectSettings As New EqualiserSettings()

        ''' <summary>
        ''' Presets loaded or saved so far, keyed by name without regard to case. Only successful
        ''' loads and saves are stored, so a missing file is tried again on every lookup.
        ''' </summary>
        Private Shared ReadOnly cache As New Dictionary(Of String, EqualiserSettings)(StringComparer.OrdinalIgnoreCase)



        Shared Sub New()

            AutoSelectSettings.AutoSelect = True

            AutoSelectSettings.Name = "Auto-Select by Genre"

        End Sub



        ''' <summary>
        ''' Lookup order: the two reserved names, then the cache, then the file name.sde in
        ''' SettingsFolderPath. Any miss or failure returns NoSettings10.
        ''' </summary>
        Public Shared Function GetSettings(ByVal name As String) As EqualiserSettings

            If Not [String].IsNullOrEmpty(name) Then

                If [String].Compare(name, "Manual", StringComparison.OrdinalIgnoreCase) = 0 Then

                    Return PlayerSettings.Dsp.ManualEqualiser

                ElseIf [String].Compare(name, "Auto-Select by Genre", StringComparison.OrdinalIgnoreCase) = 0 Then

                    Return AutoSelectSettings

                Else

                    Dim eqSettings As EqualiserSettings = Nothing

                    If cache.TryGetValue(name, eqSettings) Then Return eqSettings

                    Try

                        eqSettings = EqualiserManager.LoadSettings(FileLocation.BuildUrl(SettingsFolderPath, [name] & ".sde"))

                        If eqSettings IsNot Nothing Then

                            ' The key is the name LoadSettings took from the file name. Without
                            ' the header line that name is Nothing, so Add throws and the empty
                            ' catch leads to NoSettings10.
                            cache.Add(eqSettings.Name, eqSettings)

                            Return eqSettings

                        End If

                    Catch ex As Exception

                    End Try

                End If

            End If

            Return NoSettings10

        End Function



        ''' <summary>
        ''' Lists the .sde files directly in the settings folder, without extensions, so each entry
        ''' is a name GetSettings can load. The two reserved names are not included.
        ''' </summary>
        Public Shared Function GetEqualiserNames() As List(Of String)

            Dim eqNames As New List(Of String)()

            For Each file As Url In NativeIO.Directory.EnumerateUrls(EqualiserManager.SettingsFolderPath, "*.sde", Win32.DirectorySearchOption.TopDirectoryOnly, False)

                eqNames.Add(file.FilenameWithoutExtension)

            Next

            Return eqNames

        End Function



        ''' <summary>
        ''' Returns Nothing on any read error. A file whose first line is not [Equalizer] still
        ''' yields a flat ten-band preset, but with no name.
        ''' </summary>
        Private Shared Function LoadSettings(ByVal url As Url) As EqualiserSettings

            Dim eqSettings As EqualiserSettings = Nothing

            Try

                ' Any exception while opening or reading is swallowed. The result is then Nothing.
                Using file As FileStream = NativeIO.File.OpenReadStream(url, FileShare.[Read], FileOptions.SequentialScan, True)

                    If file IsNot Nothing Then

                        eqSettings = New EqualiserSettings()

                        Using sr As New StreamReader(file)

                            Dim line As String = sr.ReadLine()

                            If [String].Compare(line, "[Equalizer]", StringComparison.OrdinalIgnoreCase) = 0 Then

                                eqSettings.Name = url.FilenameWithoutExtension

                                While True

                                    line = sr.ReadLine()

                                    If line Is Nothing Then Exit While

                                    ' Whitespace is removed and each '.' becomes the current
                                    ' culture's decimal separator. Values written with '.'
                                    ' therefore parse under any culture, and values written by
                                    ' Save parse back under the culture that wrote them.
                                    line = StringHelper.StripWhitespace(line).Replace("."c, EnvironmentSettings.NumberDecimalSeparator)

                                    If line.StartsWith("LeftPreamp=", StringComparison.OrdinalIgnoreCase) Then

                                        Dim preAmpLevelDb As Double

                                        ' Only the left pre-amp is read; RightPreamp lines match
                                        ' neither branch and are skipped. An unparsable value
                                        ' leaves a factor of 1, which is 0 dB.
                                        If Not Double.TryParse(line.Substring(11), preAmpLevelDb) Then

                                            eqSettings.PreAmpLevel = 1

                                        Else

                                            ' The file stores dB, while the preset keeps the
                                            ' linear factor.
                                            eqSettings.PreAmpLevel = CSng(WaveForm.DecibelToAmplication(preAmpLevelDb))

                                        End If

                                    Else

                                        ' Only left band lines are used; Right and Bands lines are
                                        ' skipped. Examples: "Left3=-2.5" sets GainDb(2) to -2.5,
                                        ' "Left10=1" sets GainDb(9), and "Left12=4" first grows
                                        ' GainDb to 15 slots and then sets GainDb(11).
                                        If line.Length > 6 AndAlso line.StartsWith("Left", StringComparison.OrdinalIgnoreCase) Then

                                            ' A non-digit here gives an index outside 1..9, so the
                                            ' line is ignored; "Left0=" lines are ignored as well.
                                            Dim bandIndex As Integer = AscW(line(4)) - AscW("0"c)

                                            If bandIndex > 0 AndAlso bandIndex <= 9 Then

                                                If line(5) = "="c Then

                                                    ' A failed TryParse writes 0 into the slot, so an
                                                    ' unreadable band ends up flat.
                                                    Single.TryParse(line.Substring(6), eqSettings.GainDb(bandIndex - 1))

                                                ElseIf bandIndex = 1 Then

                                                    bandIndex = AscW(line(5)) - AscW("0"c)

                                                    If bandIndex >= 0 AndAlso bandIndex <= 5 Then

                                                        ' Left10 uses the tenth default slot, so the array
                                                        ' grows only for Left11 to Left15. Array.Resize
                                                        ' keeps the values already read.
                                                        If bandIndex > 0 AndAlso eqSettings.GainDb.Length < 15 Then System.Array.Resize(eqSettings.GainDb, 15)

                                                        ' Position 6 is taken to be '=', so the value starts
                                                        ' at position 7.
                                                        Single.TryParse(line.Substring(7), eqSettings.GainDb(9 + bandIndex))

                                                    End If

                                                End If

                                            End If

                                        End If

                                    End If

                                End While

                            End If

                        End Using

                    End If

                End Using

            Catch ex As Exception
                eqSettings = Nothing
            End Try

            Return eqSettings

        End Function



        ''' <summary>
        ''' Writes the preset to url and caches it under the file name. The name is set on a clone,
        ''' so the caller's object is not changed. Errors from opening or writing reach the caller
        ''' before the cache is touched.
        ''' </summary>
        Public Shared Sub Save(ByVal settings As EqualiserSettings, ByVal url As Url)

            Dim name As String = url.FilenameWithoutExtension

            settings = settings.Clone()

            settings.Name = name

            ' FileMode.Create replaces any existing file of that name.
            Using file As FileStream = NativeIO.File.OpenWriteStream(url, FileMode.Create, FileAccess.Write, FileShare.None, 4096, False)

                Using sw As New StreamWriter(file)

                    sw.WriteLine("[Equalizer]")

                    ' Example: a pre-amp factor of 1.0 is written as "LeftPreamp=0.0".
                    Dim preAmpLevelDb As Double = WaveForm.AmplificationToDecibel(settings.PreAmpLevel)

                    ' Formatting uses the current culture, so the separator may be ','. Values are
                    ' rounded to one decimal place.
                    sw.WriteLine("LeftPreamp=" & preAmpLevelDb.ToString("0.0"))

                    sw.WriteLine("RightPreamp=" & preAmpLevelDb.ToString("0.0"))

                    ' Bands are numbered from 1 in the file, so GainDb(0) becomes Left1 and
                    ' Right1. Both sides get the same gain.
                    For i As Integer = 1 To settings.GainDb.Length

                        Dim value As Single = settings.GainDb(i - 1)

                        sw.WriteLine("Left" & i & "=" & value.ToString("0.0"))

                        sw.WriteLine("Right" & i & "=" & value.ToString("0.0"))

                    Next

                    ' LoadSettings skips this line. On load the band count is 15 if any Left11 to
                    ' Left15 line appears, otherwise 10.
                    sw.WriteLine("Bands=" & settings.GainDb.Length)

                End Using

            End Using

            ' Replaces any cached entry, so a later GetSettings returns the saved values without
            ' reading the file.
            If cache.ContainsKey(name) Then

                cache(name) = settings

            Else

                cache.Add(name, settings)

            End If

        End Sub

    End Class



    ''' <summary>
    ''' One effect in the DSP chain. Category picks the branch each method takes, and Rank sets its
    ''' priority when it is attached to a stream.
    ''' </summary>
    Friend Class Dsp

        Public ReadOnly Id As String

        Public ReadOnly Category As DspCategory

        Public ReadOnly Name As String

        Public ReadOnly Description As String

        Public Url As Url

        Public Enabled As Boolean = False

        ''' <summary>
        ''' Stays -1 until assigned. WinAmp and Plugin effects attach at priority 1000 + Rank, so
        ''' Rank 2 gives 1002; the stereo enhancer and mono downmix use Rank directly.
        ''' </summary>
        Public Rank As Integer = -1

        ''' <summary>
        ''' Set back to NotDetected when RemoveFromStream frees the HdCd DSP.
        ''' </summary>
        Public State As HdCdStatus = HdCdStatus.NotDetected

        ''' <summary>
        ''' 0 means not loaded. Start loads only when this is 0 and Stop keeps the value, so a
        ''' restart reuses the loaded plugin.
        ''' </summary>
        Private winampPluginHandle As Integer = 0

        Private winampModuleNum As Integer = 0

        Private dspPlugin As Plugin

        ''' <summary>
        ''' Kept by AssignToStream so that RemoveFromStream detaches a Plugin effect from the same
        ''' stream.
        ''' </summary>
        Private sourceStreamHandle As Integer

        Private dspHandle As IntPtr

        Private pluginStarted As Boolean = False

        Private soundEnhancer As StereoEnhancerDsp = Nothing

        Private downmixMono As DownmixMonoDsp = Nothing



        Public Sub New(ByVal id As String, ByVal category As DspCategory, ByVal name As String, ByVal description As String, ByVal url As Url, Optional ByVal winampModuleNum As Integer = 0)

            Me.Category = category

            ' With no id given, one is built from the file name and the effect name joined by a
            ' comma.
            Me.Id = If(id, url.Filename & "," & name)

            Me.Name = name

            Me.Description = description

            Me.winampModuleNum = winampModuleNum

            Me.Url = url

        End Sub



        ''' <summary>
        ''' Name, description and DLL location all come from the plugin host, looked up by id.
        ''' </summary>
        Public Sub New(ByVal pluginId As String, ByVal dspPlugin As Plugin)

            Me.Category = DspCategory.Plugin

            Me.dspPlugin = dspPlugin

            Me.Id = pluginId

            Me.Name = dspPlugin.GetDspPluginName(pluginId)

            Me.Description = dspPlugin.GetDspPluginDescription(pluginId)

            Me.Url = New Url(dspPlugin.GetDspPluginDll(pluginId))

        End Sub



        Public ReadOnly Property WinAmpHandle() As IntPtr

            Get

                Return Bass.BassWaDsp.BASS_WADSP_GetFakeWinampWnd(winampPluginHandle)

            End Get

        End Property



        ''' <summary>
        ''' SkipSilence and Tempo never set pluginStarted, so they never report active here.
        ''' </summary>
        Public ReadOnly Property IsActive() As Boolean

            Get

                Return pluginStarted AndAlso Enabled

            End Get

        End Property



        ''' <summary>
        ''' The clone shares the plugin handle, plugin object, stream handle and started flag. The
        ''' stereo enhancer, mono downmix and HdCd handles start empty in it.
        ''' </summary>
        Public Function Clone() As Dsp

            Return New Dsp(Id, Category, Name, Description, Url, winampModuleNum) With {.Enabled = Enabled, .Rank = Rank, .sourceStreamHandle = sourceStreamHandle, .dspPlugin = dspPlugin, .winampPluginHandle = winampPluginHandle, .pluginStarted = pluginStarted}

        End Function



        Public Function Start() As Boolean

            Select Case Category

                Case DspCategory.WinAmp

                    If Not pluginStarted Then

                        ' Loading and starting go through MusicBeeApplication.Invoke. A load that
                        ' returned 0 leaves the handle at 0, so the next Start tries again.
                        MusicBeeApplication.Invoke(New MethodInvoker(Sub()

                                                                         If winampPluginHandle = 0 Then winampPluginHandle = Bass.BassWaDsp.BASS_WADSP_Load(CStr(Url), 10, 10, 100, 100, Nothing)

                                                                         If winampPluginHandle <> 0 Then

                                                                             ' The flag is set before BASS_WADSP_Start, whose
                                                                             ' result is not checked.
                                                                             pluginStarted = True

                                                                             Bass.BassWaDsp.BASS_WADSP_Start(winampPluginHandle, winampModuleNum, 0)

                                                                         End If

                                                                     End Sub))

                    End If

                    Return pluginStarted



                Case DspCategory.Plugin

                    pluginStarted = dspPlugin.StartDspPlugin(Id)

                    Return pluginStarted



                Case DspCategory.HdCd

                    Try

                        ' The library is loaded from the Dsp's Url before any HdCdApi call, and
                        ' DSP_Initialise gets the full path of bass.dll in the startup folder.
                        Win32.LoadWin32Library(CStr(Url))

                        pluginStarted = HdCdApi.DSP_Initialise(EnvironmentSettings.StartupPath + "\bass.dll")

                    Catch ex As Exception

                        ' Any failure disables the effect, so IsActive and Detect treat it as off.
                        Me.Enabled = False

                        pluginStarted = False

                    End Try

                    Return pluginStarted

                ' These two only change settings and then return True below. StereoEnhancer and
                ' DownmixMono also return True here, because their work is done in AssignToStream.
                Case DspCategory.SkipSilence

                    PlayerSettings.Dsp.SilenceRemoverEnabled = True

                Case DspCategory.Tempo

                    Player.Tempo = PlayerSettings.Dsp.DefaultTempo

            End Select

            Return True

        End Function



        ''' <summary>
        ''' HdCd has no branch here; its native DSP is freed in RemoveFromStream.
        ''' </summary>
        Public Sub [Stop]()

            Select Case Category

                Case DspCategory.WinAmp

                    If pluginStarted Then

                        Bass.BassWaDsp.BASS_WADSP_Stop(winampPluginHandle)

                        pluginStarted = False

                    End If

                Case DspCategory.Plugin

                    dspPlugin.StopDspPlugin(Id)

                    pluginStarted = False

                Case DspCategory.StereoEnhancer

                    If soundEnhancer IsNot Nothing Then

                        soundEnhancer.[Stop]()

                        ' Clearing the reference makes the next AssignToStream build a new
                        ' enhancer.
                        soundEnhancer = Nothing

                    End If

                Case DspCategory.DownmixMono

                    If downmixMono IsNot Nothing Then

                        downmixMono.[Stop]()

                        downmixMono = Nothing

                    End If

                Case DspCategory.Tempo

                    Player.Tempo = 0

                Case DspCategory.SkipSilence

                    PlayerSettings.Dsp.SilenceRemoverEnabled = False

            End Select

        End Sub



        Public Sub Configure()

            Select Case Category

                Case DspCategory.WinAmp

                    ' Starts the plugin first, since configuring needs a loaded handle.
                    If Not pluginStarted Then Start()

                    Bass.BassWaDsp.BASS_WADSP_Config(winampPluginHandle)

                Case DspCategory.Plugin

                    dspPlugin.ConfigureDspPlugin(Id)

            End Select

        End Sub



        ''' <summary>
        ''' Drops the enhancer and downmix objects without removing them from their stream, so the
        ''' next AssignToStream creates new ones.
        ''' </summary>
        Public Sub Reset()

            soundEnhancer = Nothing

            downmixMono = Nothing

        End Sub



        Public Function AssignToStream(ByVal streamHandle As Integer, ByVal file As MediaFile) As Boolean

            ' HdCd attaches through the Integer-only AssignToStream overload, so this overload
            ' does nothing for it.
            If Category = DspCategory.HdCd Then

                Return True

            Else

                ' Without a file, the WinAmp title and file name are cleared, because
                ' AssignTrackTitle treats an empty Url that way.
                If file Is Nothing Then Return Me.AssignToStream(streamHandle, "", Url.Empty)

                Return Me.AssignToStream(streamHandle, file(TagCode.ArtistAndTitle), file.Url)

            End If

        End Function



        ''' <summary>
        ''' For WinAmp and Plugin this returns whether attaching succeeded; other categories always
        ''' return True.
        ''' </summary>
        Public Function AssignToStream(ByVal streamHandle As Integer, ByVal trackTitle As String, ByVal fileUrl As Url) As Boolean

            Select Case Category

                Case DspCategory.StereoEnhancer

                    ' Created only once per Dsp. While it exists, later calls keep it on its first
                    ' stream until Stop or Reset clears it.
                    If soundEnhancer Is Nothing Then soundEnhancer = New StereoEnhancerDsp(streamHandle, Me.Rank)

                    ' The coefficient is set through a shared native function rather than the
                    ' instance, and is refreshed from settings on every call.
                    StereoEnhancerDsp.DSP_StereoEnhancer_SetWideCoeff(PlayerSettings.Dsp.SoundEnhancerLevel)



                Case DspCategory.DownmixMono

                    If downmixMono Is Nothing Then downmixMono = New DownmixMonoDsp(streamHandle, Me.Rank)



                Case DspCategory.WinAmp

                    AssignTrackTitle(trackTitle, fileUrl)

                    Return Bass.BassWaDsp.BASS_WADSP_ChannelSetDSP(winampPluginHandle, streamHandle, 1000 + Me.Rank) <> 0



                Case DspCategory.Tempo

                    ' Tempo is applied only when the default tempo is nonzero.
                    If PlayerSettings.Dsp.DefaultTempo <> 0 Then Player.ResetTempo(PlayerSettings.Dsp.DefaultTempo)



                Case DspCategory.Plugin

                    sourceStreamHandle = streamHandle

                    Return dspPlugin.AssignDspToStream(Id, streamHandle, 1000 + Me.Rank)

            End Select

            Return True

        End Function



        ''' <summary>
        ''' Only WinAmp effects receive the title and file name; other categories ignore the call.
        ''' </summary>
        Public Sub AssignTrackTitle(ByVal trackTitle As String, ByVal fileUrl As Url)

            If Category = DspCategory.WinAmp Then

                If fileUrl.IsEmpty Then

                    Bass.BassWaDsp.BASS_WADSP_SetSongTitle(winampPluginHandle, "")

                    Bass.BassWaDsp.BASS_WADSP_SetFileName(winampPluginHandle, "")

                Else

                    Bass.BassWaDsp.BASS_WADSP_SetSongTitle(winampPluginHandle, trackTitle)

                    Bass.BassWaDsp.BASS_WADSP_SetFileName(winampPluginHandle, CStr(fileUrl))

                End If

            End If

        End Sub



        ''' <summary>
        ''' Undoes AssignToStream for each category. StereoEnhancer and DownmixMono go through Stop,
        ''' which also drops their objects.
        ''' </summary>
        Public Sub RemoveFromStream()

            Select Case Category

                Case DspCategory.StereoEnhancer, DspCategory.DownmixMono

                    [Stop]()

                Case DspCategory.WinAmp

                    Bass.BassWaDsp.BASS_WADSP_ChannelRemoveDSP(winampPluginHandle)

                Case DspCategory.Plugin

                    dspPlugin.RemoveDspFromStream(Id, sourceStreamHandle)

                Case DspCategory.HdCd

                    ' Freed only while DSP_Start's handle is held, so a second call does nothing.
                    If dspHandle <> System.IntPtr.Zero Then

                        HdCdApi.DSP_Free(dspHandle)

                        dspHandle = IntPtr.Zero

                        State = HdCdStatus.NotDetected

                    End If

                Case DspCategory.Tempo

                    Player.RemoveTempo()

            End Select

        End Sub



        ''' <summary>
        ''' The native detector is asked only when the effect is started and enabled. Its integer
        ''' result is cast to HdCdStatus unchanged, and an exception counts as NotDetected.
        ''' </summary>
        Public Function Detect(ByVal streamHandle As Integer) As HdCdStatus

            If pluginStarted AndAlso Enabled Then

                Try

                    Return CType(HdCdApi.HDCD_Detect(streamHandle), HdCdStatus)

                Catch

                End Try

            End If

            Return HdCdStatus.NotDetected

        End Function



        ''' <summary>
        ''' Starts the HdCd DSP on the stream and keeps the handle that RemoveFromStream later
        ''' frees.
        ''' </summary>
        Public Sub AssignToStream(ByVal streamHandle As Integer)

            dspHandle = HdCdApi.DSP_Start(streamHandle)

        End Sub



        ''' <summary>
        ''' Wraps the native stereo enhancer in MusicBeeBass.dll; Stop removes the handle from
        ''' Initialise from the stream.
        ''' </summary>
        <SuppressUnmanagedCodeSecurity()> Private Class StereoEnhancerDsp

            Private streamHandle As Integer

            Private dspHandle As Integer

            ''' <summary>
            ''' Runs once before first use: it loads MusicBeeBass.dll from the startup folder for
            ''' the DllImport calls and passes the native side the bass.dll path.
            ''' </summary>
            Shared Sub New()

                Win32.LoadWin32Library(EnvironmentSettings.StartupPath & "\MusicBeeBass.dll")

                StereoEnhancerDsp.DSP_StereoEnhancer_Load(EnvironmentSettings.StartupPath & "\bass.dll")

            End Sub



            <DllImport("MusicBeeBass.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function DSP_StereoEnhancer_Load(<MarshalAs(UnmanagedType.LPWStr)> ByVal bassDll As String) As <MarshalAs(UnmanagedType.U1)> Boolean

            End Function



            <DllImport("MusicBeeBass.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function DSP_StereoEnhancer_Initialise(ByVal streamHandle As Integer, ByVal priority As Integer) As Integer

            End Function



            <DllImport("MusicBeeBass.dll", CallingConvention:=CallingConvention.Cdecl)> Public Shared Sub DSP_StereoEnhancer_SetWideCoeff(ByVal value As Double)

            End Sub



            Public Sub New(ByVal streamHandle As Integer, ByVal priority As Integer)

                Me.streamHandle = streamHandle

                Me.dspHandle = StereoEnhancerDsp.DSP_StereoEnhancer_Initialise(streamHandle, priority)

            End Sub



            Public Function [Stop]() As Boolean

                Return Bass.BASS_ChannelRemoveDSP(streamHandle, dspHandle)

            End Function

        End Class



        ''' <summary>
        ''' Same pattern as StereoEnhancerDsp, for the mono downmix.
        ''' </summary>
        <SuppressUnmanagedCodeSecurity()> Private Class DownmixMonoDsp

            Private streamHandle As Integer

            Private dspHandle As Integer

            Shared Sub New()

                Win32.LoadWin32Library(EnvironmentSettings.StartupPath & "\MusicBeeBass.dll")

                DownmixMonoDsp.DSP_DownmixMono_Load(EnvironmentSettings.StartupPath & "\bass.dll")

            End Sub



            <DllImport("MusicBeeBass.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function DSP_DownmixMono_Load(<MarshalAs(UnmanagedType.LPWStr)> ByVal bassDll As String) As <MarshalAs(UnmanagedType.U1)> Boolean

            End Function



            <DllImport("MusicBeeBass.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function DSP_DownmixMono_Initialise(ByVal streamHandle As Integer, ByVal priority As Integer) As Integer

            End Function



            Public Sub New(ByVal streamHandle As Integer, ByVal priority As Integer)

                Me.streamHandle = streamHandle

                Me.dspHandle = DownmixMonoDsp.DSP_DownmixMono_Initialise(streamHandle, priority)

            End Sub



            Public Function [Stop]() As Boolean

                Return Bass.BASS_ChannelRemoveDSP(streamHandle, dspHandle)

            End Function

        End Class



        ''' <summary>
        ''' Entry points in HDCD.dll, which Start loads from the Dsp's Url before the first call.
        ''' </summary>
        <SuppressUnmanagedCodeSecurity()> Private Class HdCdApi

            <DllImport("HDCD.dll", CallingConvention:=CallingConvention.Cdecl)> Public Shared Function DSP_Initialise(<[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal bassDll As String) As Boolean

            End Function



            <DllImport("HDCD.dll", CallingConvention:=CallingConvention.Cdecl)> Public Shared Function HDCD_Detect(ByVal streamHandle As Integer) As Integer

            End Function



            <DllImport("HDCD.dll", CallingConvention:=CallingConvention.Cdecl)> Public Shared Function DSP_Start(ByVal streamHandle As Integer) As IntPtr

            End Function



            <DllImport("HDCD.dll", CallingConvention:=CallingConvention.Cdecl)> Public Shared Sub DSP_Free(ByVal dspHandle As IntPtr)

            End Sub

        End Class

    End Class



    ''' <summary>
    ''' Pairs an id string with an enabled flag; only the flag can change after construction.
    ''' </summary>
    Friend Class DspState

        Public ReadOnly Id As String

        Public Enabled As Boolean



        Public Sub New(ByVal id As String, ByVal enabled As Boolean)

            Me.Id = id

            Me.Enabled = enabled

        End Sub

    End Class

End Namespace
