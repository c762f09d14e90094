Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security
Imports MusicBee.Settings

Namespace Media
Partial Class Player
    Partial Public Class SoundStream

        ''' <summary>
        ''' Builds an output-by-input gain matrix (rows are speakers, columns are source channels)
        ''' and hands it to the BASSmix source channel. speakerArrangement needs at least
        ''' outputChannelCount entries. For an input count outside 1 to 8 every cell stays zero.
        ''' </summary>
        Private Shared Sub SetMixingMatrix(ByVal streamHandle As Integer, ByVal inputChannelCount As Integer, _
                                           ByVal outputChannelCount As Integer, ByVal speakerArrangement As SpeakerLocation())
            ' VB array bounds are upper bounds, so this is outputChannelCount rows by
            ' inputChannelCount columns. Cells left unset stay 0, so any speaker no case matches
            ' is silent.
            Dim matrix(outputChannelCount - 1, inputChannelCount - 1) As Single
            Select Case inputChannelCount
                Case 1
                    For index As Integer = 0 To outputChannelCount - 1
                        ' Mono feeds every speaker whose location is non-zero at full level. A
                        ' zero entry stays silent.
                        If speakerArrangement(index) <> 0 Then
                            matrix(index, 0) = 1.0F
                        End If
                    Next index
                Case 2
                    For index As Integer = 0 To outputChannelCount - 1
                        Select Case speakerArrangement(index)
                            Case SpeakerLocation.LeftFront, SpeakerLocation.LeftRear
                                matrix(index, 0) = 1.0F
                            Case SpeakerLocation.RightFront, SpeakerLocation.RightRear
                                matrix(index, 1) = 1.0F
                            ' These positions get the average of left and right, so identical
                            ' full-scale channels sum to 0.5 + 0.5 = 1.0 rather than 2.0.
                            Case SpeakerLocation.Center, SpeakerLocation.LFE, SpeakerLocation.LeftRearCenter, SpeakerLocation.RightRearCenter
                                matrix(index, 0) = 0.5F
                                matrix(index, 1) = 0.5F
                        End Select
                    Next index
                Case 3
                    For index As Integer = 0 To outputChannelCount - 1
                        Select Case speakerArrangement(index)
                            Case SpeakerLocation.LeftFront
                                matrix(index, 0) = 1.0F
                            Case SpeakerLocation.RightFront
                                matrix(index, 1) = 1.0F
                            ' The third source channel reaches the output only through this equal
                            ' mix. 3 x 0.33 = 0.99 keeps identical full-scale inputs just under
                            ' 1.0.
                            Case SpeakerLocation.Center, SpeakerLocation.LFE, SpeakerLocation.LeftRear, SpeakerLocation.RightRear, SpeakerLocation.LeftRearCenter, SpeakerLocation.RightRearCenter
                                matrix(index, 0) = 0.33F
                                matrix(index, 1) = 0.33F
                                matrix(index, 2) = 0.33F
                        End Select
                    Next index
                Case 4
                    For index As Integer = 0 To outputChannelCount - 1
                        Select Case speakerArrangement(index)
                            Case SpeakerLocation.LeftFront
                                matrix(index, 0) = 1.0F
                            Case SpeakerLocation.RightFront
                                matrix(index, 1) = 1.0F
                            Case SpeakerLocation.Center, SpeakerLocation.LFE, SpeakerLocation.LeftRearCenter, SpeakerLocation.RightRearCenter
                                matrix(index, 0) = 0.25F
                                matrix(index, 1) = 0.25F
                                matrix(index, 2) = 0.25F
                                matrix(index, 3) = 0.25F
                            ' For four inputs, columns 2 and 3 are taken as the rear pair.
                            Case SpeakerLocation.LeftRear
                                matrix(index, 2) = 1.0F
                            Case SpeakerLocation.RightRear
                                matrix(index, 3) = 1.0F
                        End Select
                    Next index
                Case 5, 6, 7, 8
                    ' With exactly one extra output channel the arrangement is ignored and
                    ' channels pass straight through, skipping output slot 3. For example, 5 in
                    ' and 6 out maps inputs 0,1,2 to outputs 0,1,2 and inputs 3,4 to outputs 4,5,
                    ' leaving output 3 silent.
                    If outputChannelCount = inputChannelCount + 1 Then
                        For index As Integer = 0 To inputChannelCount - 1
                            matrix(If(index <= 2, index, index + 1), index) = 1.0F
                        Next index
                    Else
                        ' Otherwise each speaker reads the source column for its position. Rear
                        ' positions fall back to an earlier column when the source has too few
                        ' channels, e.g. a 5-channel source feeds RightRear from column 1 and a
                        ' 6-channel source feeds LeftRearCenter from column 4.
                        For index As Integer = 0 To outputChannelCount - 1
                            Select Case speakerArrangement(index)
                                Case SpeakerLocation.LeftFront
                                    matrix(index, 0) = 1.0F
                                Case SpeakerLocation.RightFront
                                    matrix(index, 1) = 1.0F
                                Case SpeakerLocation.Center
                                    matrix(index, 2) = 1.0F
                                Case SpeakerLocation.LFE
                                    matrix(index, 3) = 1.0F
                                Case SpeakerLocation.LeftRear
                                    matrix(index, 4) = 1.0F
                                Case SpeakerLocation.RightRear
                                    matrix(index, If(inputChannelCount <= 5, 1, 5)) = 1.0F
                                Case SpeakerLocation.LeftRearCenter
                                    matrix(index, If(inputChannelCount <= 6, 4, 6)) = 1.0F
                                Case SpeakerLocation.RightRearCenter
                                    matrix(index, If(inputChannelCount <= 5, 1, If(inputChannelCount <= 7, 5, 7))) = 1.0F
                            End Select
                        Next index
                    End If
            End Select
            Bass.BassMix.BASS_Mixer_ChannelSetMatrix(streamHandle, matrix)
        End Sub

        Private Structure SampleFormat
            Public SampleRate As Integer
            Public ChannelCount As Integer

            Public Sub New(ByVal sampleRate As Integer, ByVal channelCount As Integer)
                Me.SampleRate = sampleRate
                Me.ChannelCount = channelCount
            End Sub

            ''' <summary>
            ''' Overloads adds a two-argument comparison alongside the inherited Equals(Object),
            ''' which is left unchanged.
            ''' </summary>
            Public Overloads Function Equals(ByVal sampleRate As Integer, ByVal channelCount As Integer) As Boolean
                Return sampleRate = Me.SampleRate AndAlso channelCount = Me.ChannelCount
            End Function
        End Structure

        Private Class SampleFormatMapping
            Public Source As SampleFormat
            Public Target As SampleFormat

            Public Sub New(ByVal sourceSampleRate As Integer, ByVal sourceChannelCount As Integer, _
                           ByVal targetSampleRate As Integer, ByVal targetChannelCount As Integer)
                ' Source and Target are structure fields, not properties, so these assignments
                ' write straight into this object's copies.
                Source.SampleRate = sourceSampleRate
                Source.ChannelCount = sourceChannelCount
                Target.SampleRate = targetSampleRate
                Target.ChannelCount = targetChannelCount
            End Sub
        End Class

        ''' <summary>
        ''' Skips the runtime security stack walk on every call into MusicBeeBass.dll.
        ''' </summary>
        <SuppressUnmanagedCodeSecurity()>
        Private Class SilenceRemoverDsp
            Implements IDisposable

            <DllImport("MusicBeeBass.dll", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)> _
            Private Shared Function DSP_SilenceRemover_Init(ByVal bassDll As String) _
                As <MarshalAs(UnmanagedType.U1)> Boolean
                ' initialises the dsp and returns true if successful
                ' bassDll is the path to the 'bass.dll'     
            End Function

            ''' <summary>
            ''' Runs once, before the first use of the class, so the native side is initialised
            ''' before any CreateStream call.
            ''' </summary>
            Shared Sub New()
                DSP_SilenceRemover_Init(EnvironmentSettings.StartupPath & "\bass.dll")
            End Sub

            <DllImport("MusicBeeBass.dll", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)> _
            Private Shared Function DSP_SilenceRemover_CreateStream(ByVal streamHandle As Integer, _
                                                            ByVal sampleRate As Integer, _
                                                            ByVal channelCount As Integer, _
                                                            ByVal flags As Integer, _
                                                            ByVal silenceThreshHold As Single, _
                                                            ByVal intervalMs As Integer) As IntPtr
                ' creates a new silence remover dsp 
                ' streamHandle      The BASS stream handle.
                ' samplerate        The current sample rate of the stream.
                ' channelCount      The channels of the stream.
                ' flags             The flags of the BASS stream.
                ' silenceThreshHold Any value below will be considered as silent, vary from 0 (==ZERO) . 1 (== DigitalMax).
                ' intervalMs        Specifies the size of the algorithms time window in milliseconds.
                ' Return value: The instance handle of the silence remover dsp, or NULL on error.
            End Function

            <DllImport("MusicBeeBass.dll", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)> _
            Private Shared Function DSP_SilenceRemover_GetStreamHandle(ByVal silenceDspInfo As IntPtr) As Integer
                ' gets the handle of the created stream
                ' Return value: The channel handle.
            End Function

            <DllImport("MusicBeeBass.dll", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)> _
            Private Shared Sub DSP_SilenceRemover_Disable(ByVal silenceDspInfo As IntPtr)
                ' Disables the silence remover dsp and releases the resources allocated with BASS.
                ' If you call DSP_SilenceRemover_ChannelClose() after this, the audio that was buffered, except the silence, is still played.
                ' silenceDspInfo, handle of the silence remover dsp returned from DSP_SilenceRemover_CreateStream().     
            End Sub

            <DllImport("MusicBeeBass.dll", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)> _
            Private Shared Sub DSP_SilenceRemover_ResetBuffer(ByVal silenceDspInfo As IntPtr)
                ' Resets the buffer. Call this if you set the channel position.
                ' silenceDspInfo, handle of the silence remover dsp returned from DSP_SilenceRemover_CreateStream().   
            End Sub

            <DllImport("MusicBeeBass.dll", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)> _
            Private Shared Sub DSP_SilenceRemover_Close(ByVal silenceDspInfo As IntPtr)
                ' When channel is to be closed, so disposed of by BASS, this is called to 
                ' end the silence remover dsp and close the memory stream and Free the object.
                ' silenceDspInfo, handle of the silence remover dsp returned from DSP_SilenceRemover_CreateStream().       
            End Sub

            Private silenceDspInfo As IntPtr
            ''' <summary>
            ''' Handle is the stream the native DSP creates and that gets played. SourceStreamHandle
            ''' is the stream it reads from. Handle stays 0 when creation fails.
            ''' </summary>
            Public Handle As Integer
            Public SourceStreamHandle As Integer

            Public Sub New(streamHandle As Integer, flags As Bass.BASSFlag)
                SourceStreamHandle = streamHandle
                Dim sampleRate As Integer, channelCount As Integer
                With Bass.BASS_ChannelGetInfo(streamHandle)
                    sampleRate = .freq
                    channelCount = .chans
                End With
                ' 0.0015 on the 0 to 1 scale is about -56.5 dBFS (20 x log10(0.0015)). The
                ' analysis window is 1000 ms.
                silenceDspInfo = DSP_SilenceRemover_CreateStream(streamHandle, sampleRate, _
                                                                  channelCount, flags, 0.0015F, 1000)
                ' Only a successfully created DSP is registered in streamResources, keyed by its
                ' output handle.
                If Not silenceDspInfo = IntPtr.Zero Then
                    Handle = DSP_SilenceRemover_GetStreamHandle(silenceDspInfo)
                    SyncLock streamResources
                        streamResources.Add(Handle, Me)
                    End SyncLock
                End If
            End Sub

            Public Sub Dispose() Implements System.IDisposable.Dispose
                ' A non-zero Integer converts to True. The handle is zeroed after freeing so a
                ' second Dispose does not free it again.
                If SourceStreamHandle Then
                    Bass.BASS_StreamFree(SourceStreamHandle)
                    SourceStreamHandle = 0
                End If
                DSP_SilenceRemover_Close(silenceDspInfo)
                GC.SuppressFinalize(Me)
            End Sub

            ''' <summary>
            ''' Per the native contract, audio already buffered, minus the silence, still plays if
            ''' the DSP is closed after this.
            ''' </summary>
            Public Sub Disable()
                DSP_SilenceRemover_Disable(silenceDspInfo)
            End Sub

            ''' <summary>
            ''' Length and position refer to the source stream, not the silence-removed output.
            ''' </summary>
            Public Function GetLength() As Long
                Return Bass.BASS_ChannelGetLength(SourceStreamHandle)
            End Function

            Public Function GetPosition() As Long
                Return Bass.BASS_ChannelGetPosition(SourceStreamHandle)
            End Function

            Public Sub SetPosition(position As Long)
                Bass.BASS_ChannelSetPosition(SourceStreamHandle, position)
                ' Without the reset, audio buffered from before the jump would still be played
                ' after it.
                DSP_SilenceRemover_ResetBuffer(silenceDspInfo)
            End Sub
        End Class

        <SuppressUnmanagedCodeSecurity()>
        Private Class PanDsp

            <DllImport("MusicBeeBass.dll", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)> _
            Private Shared Function DSP_Pan_Load(ByVal bassDll As String) As <MarshalAs(UnmanagedType.U1)> Boolean
                ' initialises the dsp and returns true if successful
                ' bassDll is the path to the 'bass.dll'    
            End Function

            <DllImport("MusicBeeBass.dll", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)> _
            Private Shared Function DSP_Pan_Initialise(ByVal streamHandle As Integer, _
                                                       ByVal priority As Integer) As Integer
                ' creates a new 2 channel input/output pan dsp and returns the instance/handle if successful
                ' streamHandle is the Bass.BASS_StreamCreateX_() handle for any stereo stream
                ' priority is the DSP priority
            End Function

            <DllImport("MusicBeeBass.dll", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)> _
            Private Shared Sub DSP_Pan_SetPan(ByVal value As Single)
                ' sets the pan value, from -1 to 1
            End Sub

            ''' <summary>
            ''' The native library is loaded from the startup folder before DSP_Pan_Load, the first
            ''' call into it.
            ''' </summary>
            Shared Sub New()
                Win32.LoadWin32Library(EnvironmentSettings.StartupPath & "\MusicBeeBass.dll")
                DSP_Pan_Load(EnvironmentSettings.StartupPath & "\bass.dll")
            End Sub

            Private streamHandle, dspHandle As Integer

            Public Sub New(ByVal streamHandle As Integer, ByVal priority As Integer)
                Me.streamHandle = streamHandle
                ' The native DSP is two-channel, so streamHandle must be a stereo stream. priority
                ' is the BASS DSP priority, where higher values run earlier in the chain.
                dspHandle = DSP_Pan_Initialise(streamHandle, priority)
            End Sub

            Public Function [Stop]() As Boolean
                Return Bass.BASS_ChannelRemoveDSP(streamHandle, dspHandle)
            End Function

            ''' <summary>
            ''' DSP_Pan_SetPan takes no instance handle, so the value (-1 to 1) applies to every
            ''' PanDsp at once.
            ''' </summary>
            Public Sub SetPan(ByVal value As Single)
                DSP_Pan_SetPan(value)
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' Copies a plugin-supplied Stream into a temp file on a background thread. BASS meanwhile
    ''' reads that file through user callbacks that block until enough has been downloaded.
    ''' </summary>
    Public Class PluginStorageStream

        Public StreamHandle As Integer

        ' The fixed number of bytes to buffer.  This is there
        ' to ensure that BASS has enough data to initialize the
        ' decoder before we get to the end of the file when in
        ' loop mode
        Private Const minDownloadBytes As Integer = 384 * 1024

        ' Milliseconds to wait before giving up on a synchronization attempt
        Private timeout As Integer
        ''' <summary>
        ''' Keeping the procs in a field keeps the callback delegates referenced for as long as BASS
        ''' may call them.
        ''' </summary>
        Private ReadOnly streamProcs As Bass.BASS_FILEPROCS

        ' The stream that contains the song that is being played
        Private sourceStream As Stream

        ' Readers and writers: variables to help synchronize downloads
        ' with their usage.

        ' Reader only object
        Private reader As FileStream

        ''' <summary>
        ''' Grows to the largest request BASS makes and never shrinks.
        ''' </summary>
        Private readBuffer As Byte() = New Byte(65535) {}
        Private readerPosition As Long = 0

        ' Writer only objects
        Private writer As FileStream
        Private downloadToUrl As String
        Private downloadCompleted As Boolean = False
        Private downloadFailed As Boolean = False
        ''' <summary>
        ''' Written only by the downloader thread.
        ''' </summary>
        Private downloadedBytes As Long = 0
        Private downloaderThread As Threading.Thread

        ' downloadedBytes and associated variables shared by both reader and writer.  
        ' All access to these should be guarded by SyncLock resourceLock.
        Private gotoDownloadPosition As Long = Long.MaxValue
        ''' <summary>
        ''' Manual-reset event. The reader resets it before waiting, and the writer sets it once
        ''' downloadedBytes reaches gotoDownloadPosition or the download ends.
        ''' </summary>
        Private gotoDownloadReady As New System.Threading.ManualResetEvent(False)
        ''' <summary>
        ''' When False, sync targets are not clamped to the length and seeks near the end are not
        ''' refused.
        ''' </summary>
        Private isKnownFileLength As Boolean

        Private ReadOnly resourceLock As New Object()

        Public Sub New(sourceStream As Stream, flags As Bass.BASSFlag)
            ' The stream that data will be read from, if not already seekable.
            ' Flags for BASS_StreamCreateFile
            Me.sourceStream = sourceStream
            ' A reported length of 0 is treated as unknown.
            isKnownFileLength = sourceStream.Length > 0
            ' 20 s per sync attempt before Read fails.
            timeout = 20000

            ' FileShare.Read lets the reader open the same file. The temp path comes back in
            ' downloadToUrl.
            Me.writer = FileLocation.GetTempStream(".tmp", FileAccess.Write, FileShare.Read, 65536, downloadToUrl)

            Try
                'get the file length before anything else, because once
                'we've created our streams, we will have taken control of the source 
                'stream, and it will not be safe to get the length ourselves.
                If isKnownFileLength Then
                    ' Pre-sizing means reads past the downloaded point return zeros rather than
                    ' end of file. This is why every read and forward seek waits on
                    ' SynchroniseToDownload first.
                    writer.SetLength(sourceStream.Length)
                End If
                ' ReadWrite sharing is required because the writer still holds the file open for
                ' writing.
                Me.reader = Win32.NativeIO.File.OpenReadStream(downloadToUrl, FileShare.ReadWrite, FileOptions.None, False)
            Catch
                ' The writer is closed first so CloseFile can delete the temp file. CloseFile also
                ' closes sourceStream before the exception propagates.
                writer.Dispose()
                writer = Nothing
                CloseFile(IntPtr.Zero)
                Throw
            End Try

            'Now that we've got our locally cached file, lets start a background thread
            'to download the file.
            downloaderThread = New Threading.Thread(AddressOf ExecuteDownload)
            ' Started before the BASS stream exists so data is already arriving on the first Read.
            ' As a foreground thread it keeps the process alive until the download ends or
            ' CloseFile aborts it.
            downloaderThread.Start()

            'Now that its downloading in the background, create our BASS_FILEPROCS structure and stream object.
            streamProcs = New Bass.BASS_FILEPROCS(New Bass.FILECLOSEPROC(AddressOf CloseFile), New Bass.FILELENPROC(AddressOf GetFileLength), New Bass.FILEREADPROC(AddressOf Read), New Bass.FILESEEKPROC(AddressOf Seek))

            'create the internal stream pointing to our version of the file.
            Me.StreamHandle = Bass.BASS_StreamCreateFileUser(downloadToUrl, flags, streamProcs, IntPtr.Zero)

            ' StreamHandle stays 0 so callers can detect failure. The temp file, thread and source
            ' stream are released here.
            If Me.StreamHandle = 0 Then
                CloseFile(IntPtr.Zero)
            End If
        End Sub

        ' Called by the writer.
        Private Sub ExecuteDownload()
            Try
                Dim buffer As Byte() = New Byte(65535) {}
                Do
                    ' Read returning 0 is end of stream.
                    Dim bytesRead As Integer = sourceStream.Read(buffer, 0, buffer.Length)
                    'Nothing more to read, jump out now
                    If bytesRead = 0 Then
                        Exit Do
                    End If

                    'Some data was read, lets write it
                    writer.Write(buffer, 0, bytesRead)
                    ' Flushed before downloadedBytes is advanced, so any byte the reader is told
                    ' about is already in the file.
                    writer.Flush()

                    'increment our data to keep track of how much we've downloaded
                    'and potentially update any streams reading this file if they,
                    'are stalling waiting for this chunk of the stream
                    downloadedBytes += bytesRead
                    If downloadedBytes >= gotoDownloadPosition Then
                        'First check: Don't bother getting the 
                        'critical section if not necessary.
                        SyncLock resourceLock
                            'Second check: Make sure noone
                            'else got in while we were outside
                            'of the lock.
                            If downloadedBytes >= gotoDownloadPosition Then
                                gotoDownloadReady.Set()
                                ' Resetting the target means later chunks skip the lock until a
                                ' reader asks for a new position.
                                gotoDownloadPosition = Long.MaxValue
                            End If
                        End SyncLock
                    End If
                Loop
            Catch
                ' This includes the abort raised by CloseFile. Later syncs then return False
                ' without waiting.
                downloadFailed = True
            Finally
                'We're done writing to the cached file, we can close this stream 
                'now, and set flags so that clients know we've finished 
                SyncLock resourceLock
                    ' Set on failure too, so no reader waits for data that will never arrive.
                    downloadCompleted = True
                    'In case anyone is waiting on the file to download a certain
                    'way, set the event so they're not waiting for the whole
                    'file to be downloaded.
                    If gotoDownloadReady IsNot Nothing Then
                        gotoDownloadReady.Set()
                    End If
                    gotoDownloadPosition = Long.MaxValue
                End SyncLock
                Try
                    writer.Close()
                Catch
                End Try
                ' sourceStream stays open because GetFileLength still reads its Length.
                writer = Nothing
                'at long last source stream can be closed (in CloseFile())
            End Try
        End Sub

        ''' <summary>
        ''' This is the BASS close callback and also the constructor's cleanup path. Each resource
        ''' is nulled after release, so repeated calls skip it. downloadCompleted is set first so no
        ''' new wait starts.
        ''' </summary>
        Private Sub CloseFile(user As IntPtr)
            'The caller for this BASS_FILEPROC is ending the BASS_CHANNEL stream and the
            'bufferingBassStream
            'unregister it and kill this file

            downloadCompleted = True

            If reader IsNot Nothing Then
                Try
                    reader.Close()
                Catch
                End Try
                reader = Nothing
            End If
            If downloaderThread IsNot Nothing AndAlso downloaderThread.IsAlive Then
                Try
                    ' Abort breaks a blocking source Read. Join lets the downloader's Finally
                    ' close the writer before the file is deleted below.
                    downloaderThread.Abort()
                    downloaderThread.Join()
                Catch
                End Try
                downloaderThread = Nothing
            End If
            If gotoDownloadReady IsNot Nothing Then
                Try
                    gotoDownloadReady.Dispose()
                Catch
                End Try
                gotoDownloadReady = Nothing
            End If
            ' Deleted only after both file streams are closed.
            If Win32.NativeIO.File.Exists(downloadToUrl) Then
                Win32.NativeIO.File.Delete(downloadToUrl, True)
            End If
            ' Closed last because the downloader and GetFileLength use it.
            If sourceStream IsNot Nothing Then
                Try
                    sourceStream.Close()
                Catch
                End Try
                sourceStream = Nothing
            End If
        End Sub

        Private Function GetFileLength(user As IntPtr) As Long
            'This must always return the full, final length 
            'of the file to the BASS_CHANNEL creator.
            Return sourceStream.Length
        End Function

        ''' <summary>
        ''' Returns False on download failure or timeout. The target is raised to at least 384 KB
        ''' and capped at a known length. For example, a request for 100,000 bytes on a 5 MB file
        ''' waits for 393,216 bytes, and on a 200 KB file waits for all 204,800.
        ''' </summary>
        Private Function SynchroniseToDownload(ByVal synchToPosition As Long) As Boolean
            'Wait until we've got at least to the desired point
            If downloadFailed Then
                'Caller should notice this result and not call read or seek before the next sync without a big 
                'enough change in state to have possibly resolved the problem
                Return False
            End If

            'Don't synchronize to anything smaller than the minimum
            'download bytes
            If synchToPosition < minDownloadBytes Then
                'However, don't synchronize past the end of the 
                'file.
                If sourceStream.Length >= minDownloadBytes OrElse Not isKnownFileLength Then
                    synchToPosition = minDownloadBytes
                Else
                    synchToPosition = sourceStream.Length
                End If
            ElseIf synchToPosition > sourceStream.Length AndAlso isKnownFileLength Then
                synchToPosition = sourceStream.Length
            End If

            'Make sure we've actually downloaded up to where
            'we want to seek
            If synchToPosition > downloadedBytes AndAlso Not downloadCompleted Then
                'Tell the writer to notify us when the download reaches
                'the given point.
                Dim synched As Boolean
                ' Rechecked under the lock because the writer may have passed the target or
                ' finished since the first check.
                SyncLock resourceLock
                    synched = synchToPosition > downloadedBytes AndAlso Not downloadCompleted
                    If synched Then
                        gotoDownloadPosition = synchToPosition
                        ' Resetting inside the lock means a Set the writer issues after this point
                        ' is not lost.
                        gotoDownloadReady.Reset()
                    End If
                End SyncLock
                If synched Then
                    'Wait until the download gets enough data.
                    If Not gotoDownloadReady.WaitOne(timeout) Then
                        'Caller should notice this result and not call read or seek before the next sync without a big 
                        'enough change in state to have possibly resolved the problem
                        Return False
                    End If
                End If
            End If
            ' Also True when the download ended short of the target. The read that follows may
            ' then get fewer bytes.
            Return True
        End Function

        ''' <summary>
        ''' BASS read callback. -1 is returned for sync failure, timeout, exception or no data.
        ''' </summary>
        Private Function Read(ByVal bufferPtr As IntPtr, ByVal length As Integer, ByVal user As IntPtr) As Integer
            Try
                'Wait until we've downloaded the data we're going to read
                If Not SynchroniseToDownload(readerPosition + length) Then
                    Return -1
                End If
                If length > readBuffer.Length Then
                    readBuffer = New Byte(length - 1) {}
                End If
                ' May return fewer bytes than requested. Only that count is copied and reported.
                Dim totalBytesRead As Integer = Me.reader.Read(readBuffer, 0, length)
                If totalBytesRead = 0 Then
                    Return -1
                End If
                readerPosition += totalBytesRead
                Marshal.Copy(readBuffer, 0, bufferPtr, totalBytesRead)

                Return totalBytesRead
            Catch
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' BASS seek callback. A non-negative offset is an absolute position. A negative one is
        ''' applied to the current position, and moving below 0 leaves the reader at 0 and returns
        ''' False.
        ''' </summary>
        Private Function Seek(ByVal offset As Long, ByVal user As IntPtr) As Boolean
            Try
                'BASS sometimes will seek below zero, I'm guessing as an
                'error condition.
                If offset < 0 Then
                    If Me.readerPosition + offset < 0 Then
                        Me.readerPosition = Me.reader.Seek(0, SeekOrigin.Begin)
                        Return False
                    End If
                    Me.readerPosition = reader.Seek(readerPosition + offset, SeekOrigin.Begin)
                    Return True
                Else
                    'refuse seeks close to the end of the file, otherwise wait until the
                    'download has reached the new position
                    If (isKnownFileLength AndAlso offset >= sourceStream.Length - 1024) OrElse
                        Not SynchroniseToDownload(offset) Then
                        Return False
                    End If
                    Me.readerPosition = Me.reader.Seek(offset, SeekOrigin.Begin)
                    ' True only if the reader actually reached the requested offset.
                    Return Me.readerPosition = offset
                End If

            Catch
                Return False
            End Try
        End Function

    End Class
End Class
End Namespace
