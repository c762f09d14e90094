' Measures loudness and peak level for a list of media files and turns them into gain values, with
' a separate album entry at the end. Analyse decodes each file on the calling thread, while a
' background worker feeds the samples to the native loudness library and tracks the peak. The two
' threads share two audio buffers in turn: the caller fills one while the worker processes the
' other. Two AutoResetEvents keep them in step: mergeAudioEvent hands a filled buffer to the
' worker, and analyseAudioEvent reports that the worker is done with it.
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Threading

Namespace Media
<SuppressUnmanagedCodeSecurity()> _
Class ReplayGainAnalyser
    <DllImport("lib1770.dll", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function bs1770_ctx_open_default(count As Integer) As IntPtr
    End Function
    <DllImport("lib1770.dll", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Sub bs1770_ctx_close(context As IntPtr)
    End Sub
    <DllImport("lib1770.dll", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Sub bs1770_ctx_add_samples_i_f32(context As IntPtr, index As Integer, sampleRate As Double, numChannels As Integer,
                                                    <[In](), Out()> samples As Single(), sampleCount As Integer)
    End Sub
    <DllImport("lib1770.dll", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function bs1770_ctx_track_lufs_r128(context As IntPtr, index As Integer) As Double
    End Function
    <DllImport("lib1770.dll", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function bs1770_ctx_track_lufs(context As IntPtr, index As Integer) As Double
    End Function
    <DllImport("lib1770.dll", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function bs1770_ctx_album_lufs_r128(context As IntPtr, index As Integer) As Double
    End Function
    <DllImport("lib1770.dll", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function bs1770_ctx_track_lra_default(context As IntPtr, index As Integer) As Double
    End Function
    Public Shared Function Analyse(files As IList(Of MediaFile), progressHandler As ReplayGainAnalyseHandler) As GainInformation()
        ' The array's upper bound is files.Count, so it has one slot more than there are files;
        ' that last slot holds the album result.
        Dim returnArray(files.Count) As GainInformation
        Dim currentPeak As Double = 0

        Dim gainAnalysisThread As New Thread(AddressOf ExecuteGainAnalysis)
        gainAnalysisThread.Priority = ThreadPriority.Highest
        gainAnalysisThread.IsBackground = True
        Dim mergeAudioEvent As New AutoResetEvent(False)
        Dim analyseAudioEvent As New AutoResetEvent(True)
        'create analysis context
        Dim ctx = bs1770_ctx_open_default(1)
        ' Single-element arrays act as shared boxes, so values the caller changes per file or per
        ' buffer are seen by the worker thread through the same reference.
        Dim channels(0) As Integer
        Dim sampleRates(0) As Integer
        Dim currentBufferChannel(0) As Integer
        Dim audioData(1)() As Single
        Dim audioDataLens(1) As Integer
        Dim windowPeak(0) As Double
        Dim threadException(0) As Exception
        audioData(0) = New Single(16383) {}
        audioData(1) = New Single(16383) {}
        threadException(0) = Nothing

        ' The order of this array must match the indexes 0 to 9 that ExecuteGainAnalysis reads
        ' back.
        gainAnalysisThread.Start(New Object() {mergeAudioEvent, analyseAudioEvent, ctx, sampleRates, channels, currentBufferChannel, audioData, audioDataLens, windowPeak, threadException})
        Try
            For fileIndex As Integer = 0 To files.Count - 1
                Dim currentFile As MediaFile = files(fileIndex)
                If progressHandler IsNot Nothing Then progressHandler.Invoke(currentFile)
                Dim soundStream = Player.OpenStream(currentFile, False, True)
                Try
                    ' The final wait for the previous file used up the signal, so it is set again
                    ' here; otherwise the first wait in the loop below would block forever.
                    analyseAudioEvent.Set()
                    sampleRates(0) = soundStream.SampleRate
                    channels(0) = soundStream.ChannelCount
                    windowPeak(0) = 0
                    currentBufferChannel(0) = 0
                    Dim currentInputChannel As Integer = 0
                    While Bass.BASS_ChannelIsActive(soundStream.Handle) <> 0
                        ' The Or combines a flag with a 65536-byte length; at four bytes per
                        ' sample that is 16384 samples, which exactly fills one buffer.
                        Dim bytesRead = Bass.BASS_ChannelGetData(soundStream.Handle, audioData(currentInputChannel), &H40000000 Or 65536)
                        If bytesRead <= 0 Then
                            Exit While
                        End If
                        ' Waits until the worker has finished the other buffer before the shared
                        ' index and length are overwritten and a new buffer is handed over.
                        analyseAudioEvent.WaitOne()
                        ' Errors from the worker are stored in the shared box and rethrown here,
                        ' so they end the analysis on the calling thread.
                        If threadException(0) IsNot Nothing Then
                            Throw threadException(0)
                        End If
                        currentBufferChannel(0) = currentInputChannel
                        audioDataLens(currentInputChannel) = bytesRead \ 4
                        mergeAudioEvent.Set()
                        'swap buffers
                        currentInputChannel = If(currentInputChannel = 1, 0, 1)
                    End While
                    ' Waits for the last buffer to be processed, so the peak and loudness read
                    ' next include the whole file.
                    analyseAudioEvent.WaitOne()
                    If threadException(0) IsNot Nothing Then
                        Throw threadException(0)
                    End If
                    Dim windowPeakValue As Double = windowPeak(0)
                    ' Gain is -18 minus the measured loudness; for example, a track measured at
                    ' -10 gets a gain of -8.
                    returnArray(fileIndex) = New GainInformation(-18 - bs1770_ctx_track_lufs_r128(ctx, 0), windowPeakValue)
                    ' Keeps the highest per-file peak for the album entry.
                    If windowPeakValue > currentPeak Then currentPeak = windowPeakValue

                Finally
                    soundStream.Close(0)
                End Try
            Next

            ' With a single file no album entry is made, and the extra slot stays Nothing.
            If files.Count > 1 Then
                returnArray(files.Count) = New GainInformation(-18 - bs1770_ctx_album_lufs_r128(ctx, 0), currentPeak)
            End If
        Finally
            ' The worker is usually blocked on mergeAudioEvent; aborting it sends control to its
            ' outer Catch, which disposes both events.
            gainAnalysisThread.Abort()
            bs1770_ctx_close(ctx)
            audioData(0) = Nothing
            audioData(1) = Nothing
        End Try
        Return returnArray
    End Function
    ''' <summary>
    ''' Runs on the background thread in an endless loop, processing one buffer each time it is
    ''' signalled.
    ''' </summary>
    Private Shared Sub ExecuteGainAnalysis(parameters As Object)
        Dim parameterValues() As Object = parameters
        Dim mergeAudioEvent As AutoResetEvent = parameterValues(0)
        Dim analyseAudioEvent As AutoResetEvent = parameterValues(1)
        Dim ctx As IntPtr = parameterValues(2)
        Dim sampleRates() As Integer = parameterValues(3)
        Dim channels() As Integer = parameterValues(4)
        Dim currentBufferChannel() As Integer = parameterValues(5)
        Dim audioData As Single()() = parameterValues(6)
        Dim audioDataLens() As Integer = parameterValues(7)
        Dim windowPeak() As Double = parameterValues(8)
        Dim threadException() As Exception = parameterValues(9)
        Try
            While True
                Try
                    mergeAudioEvent.WaitOne()
                    Dim sampleRate As Double = sampleRates(0)
                    Dim channelCount As Integer = channels(0)
                    Dim currentChannel As Integer = currentBufferChannel(0)
                    Dim currentBuffer As Single() = audioData(currentChannel)
                    Dim currentBufferLen As Integer = audioDataLens(currentChannel)
                    'add audio to Loudness data collector
                    Dim newWindowPeak = windowPeak(0)
                    ' The peak is the largest absolute sample value; it starts from the stored
                    ' value, so it carries over between buffers of the same file.
                    For i = 0 To currentBufferLen - 1
                        Dim absValue As Double = Math.Abs(currentBuffer(i))
                        If absValue > newWindowPeak Then newWindowPeak = absValue
                    Next
                    ' The library takes frames, not samples, so the count is divided by channels;
                    ' for example, 16384 stereo samples are 8192 frames.
                    bs1770_ctx_add_samples_i_f32(ctx, 0, sampleRate, channelCount, currentBuffer, currentBufferLen \ channelCount)
                    windowPeak(0) = newWindowPeak
                Catch ex As Exception
                    threadException(0) = ex
                Finally
                    ' Always signals the caller, even after an error, so the caller never waits
                    ' forever and can see the stored exception.
                    analyseAudioEvent.Set()
                End Try
            End While
        Catch
            'thread abort
            mergeAudioEvent.Dispose()
            analyseAudioEvent.Dispose()
        End Try
    End Sub
End Class
End Namespace
