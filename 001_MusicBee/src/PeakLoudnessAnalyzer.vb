' Measures loudness and sample peak for a list of media files with the native lib1770 library, and
' returns one value per track plus an album value in one extra final slot. Each concurrently
' processed file claims a slot that owns two 16384-float buffers and a per-slot state in the
' native context. The main loop waits for a free slot, claims it and starts a task for the file.
' In that task a reader fills the two buffers in turn from the decoder while a consumer task scans
' the other buffer for peaks and feeds it to the native context. When every slot has been
' returned, the album loudness is read and the context is closed.
Imports Microsoft.VisualBasic
Imports System
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Runtime.InteropServices
Imports System.Security

<SuppressUnmanagedCodeSecurity()> _
Friend NotInheritable Class PeakLoudnessAnalyzer

    ''' <summary>
    ''' The progress callback, if given, receives 0 and the file just before that file's slot is
    ''' claimed.
    ''' </summary>
    Public Shared Function MeasureTracks(files As IList(Of MediaFile), progress As ItemProcessor) As Decibels()

        ' An upper bound of files.Count gives Count+1 elements: one per track, then the album
        ' result in the last one; tracks whose measurement throws keep the default value.
        Dim results As Decibels() = New Decibels(files.Count) {}
        Dim maxPeak As Double = 0

        Dim threadCount As Integer = AppSettings2.EncodingThreadCount
        ' Never uses more slots than files, so a single file runs on one slot.
        If files.Count < threadCount Then
            threadCount = files.Count
        End If

        Dim buffers As Single()()() = New Single(threadCount - 1)()() {}
        Dim freeBuffers As New List(Of Integer)(threadCount)
        Dim bufferEvents As ManualResetEvent() = New ManualResetEvent(threadCount - 1) {}

        For i As Integer = 0 To threadCount - 1
            buffers(i) = New Single()() {New Single(16383) {}, New Single(16383) {}}

            freeBuffers.Add(i)
            ' Events start signaled, so WaitAny returns at once while unused slots remain.
            bufferEvents(i) = New ManualResetEvent(True)
        Next

        ' The thread argument of the later native calls selects one of these threadCount per-slot
        ' states.
        Dim context As IntPtr = bs1770_ctx_open_default(threadCount)

        For fileIdx As Integer = 0 To files.Count - 1
            WaitHandle.WaitAny(bufferEvents)
            ' Local copy captured by the lambdas, so each task keeps its own file index.
            Dim trackIndex As Integer = fileIdx
            Dim input As MediaFile = files(trackIndex)
            If Not progress Is Nothing Then progress(0, input)

            Dim threadIdx As Integer
            SyncLock freeBuffers
                threadIdx = freeBuffers(freeBuffers.Count - 1)
                ' Resetting while the slot is claimed makes WaitAny block once all slots are busy;
                ' the lock is shared with the tasks that return slots.
                bufferEvents(threadIdx).Reset()
                freeBuffers.RemoveAt(freeBuffers.Count - 1)
            End SyncLock

            Task.Factory.StartNew(Sub()
                                      Dim source = PlaybackService.ajkt(input, False, True)
                                      Dim blockCounts As Integer() = New Integer(1) {}
                                      Dim finished As Boolean = False
                                      Dim peak As Double = 0

                                      ' readySignal hands a filled buffer to the consumer;
                                      ' freeSignal tells the reader the consumer has finished its
                                      ' previous buffer, and it starts set so the first handover
                                      ' does not wait.
                                      Using readySignal As New AutoResetEvent(False), freeSignal As New AutoResetEvent(True)

                                          Task.Factory.StartNew(Sub()

                                                                    ' The consumer alternates buffers 0 and 1 in the
                                                                    ' same order as the reader.
                                                                    Dim bufferIdx As Integer = 0
                                                                    Try
                                                                        Do
                                                                            readySignal.WaitOne()
                                                                            Try
                                                                                ' The reader sets finished in its Finally and then
                                                                                ' signals readySignal, so the consumer leaves the
                                                                                ' loop.
                                                                                If finished Then
                                                                                    Exit Do
                                                                                End If
                                                                                Dim blockPeak As Double

                                                                                Dim SamplePointer As Single() = buffers(threadIdx)(bufferIdx)
                                                                                ' Seeding with the running peak means only larger
                                                                                ' samples can raise it.
                                                                                blockPeak = peak

                                                                                For i As Integer = blockCounts(bufferIdx) - 1 To 0 Step -1
                                                                                    Dim check As Double = System.Math.Abs(CDbl(SamplePointer(i)))
                                                                                    If check > blockPeak Then
                                                                                        blockPeak = check
                                                                                    End If
                                                                                Next

                                                                                If blockPeak > peak Then
                                                                                    peak = blockPeak
                                                                                End If

                                                                                ' Frames are samples divided by channels: 16384
                                                                                ' floats in stereo give 8192 frames.
                                                                                bs1770_ctx_add_samples_i_f32(context, threadIdx, source.ajrc.ajps, source.ajrc.ajpr, SamplePointer, blockCounts(bufferIdx) \ source.ajrc.ajpr)
                                                                            Catch ex As Exception
                                                                            End Try
                                                                            ' Signaled even when processing threw, so the reader
                                                                            ' cannot wait forever.
                                                                            freeSignal.Set()
                                                                            bufferIdx = If(bufferIdx = 1, 0, 1)
                                                                        Loop
                                                                    Catch ex As Exception
                                                                    End Try
                                                                End Sub)

                                          ' start reader

                                          Try
                                              DiscApi.xbw(source.ajrd, CType(77825, DiscApi.bbd), 0.0F)

                                              Dim bufferIdx As Integer = 0
                                              Do
                                                  ' The returned count is divided by 4, the size of a
                                                  ' Single, to give samples; reading into one buffer
                                                  ' overlaps the consumer's work on the other.
                                                  blockCounts(bufferIdx) = DiscApi.xbh(source.ajrd, buffers(threadIdx)(bufferIdx), 1073807360) \ 4
                                                  ' Waits until the consumer has released the previous
                                                  ' buffer before handing this one over.
                                                  freeSignal.WaitOne()
                                                  ' A count of zero or less ends the loop without
                                                  ' signaling, so the empty block is never processed.
                                                  If blockCounts(bufferIdx) <= 0 Then
                                                      Exit Do
                                                  End If
                                                  readySignal.[Set]()
                                                  bufferIdx = If(bufferIdx = 1, 0, 1)
                                              Loop
                                              ' The last freeSignal wait ensures the consumer is
                                              ' finished, so peak is final here. The value is -18
                                              ' minus track LUFS: at -23 LUFS it is 5.
                                              results(trackIndex) = New Decibels(-18 - bs1770_ctx_track_lufs_r128(context, threadIdx), peak)
                                              ' maxPeak is shared by all tasks, so it is updated
                                              ' under a lock.
                                              SyncLock results
                                                  If peak > maxPeak Then
                                                      maxPeak = peak
                                                  End If
                                              End SyncLock
                                          Catch ex As Exception
                                          Finally
                                              source.ajsy(0)
                                              ' Runs on failure too: the consumer is stopped, and
                                              ' the slot is returned and signaled so the main loop
                                              ' and WaitAll can go on.
                                              finished = True
                                              readySignal.[Set]()
                                              SyncLock freeBuffers
                                                  freeBuffers.Add(threadIdx)
                                                  bufferEvents(threadIdx).[Set]()
                                              End SyncLock
                                          End Try
                                      End Using
                                  End Sub)
        Next
        ' All events are set again only when every started task has returned its slot.
        ManualResetEvent.WaitAll(bufferEvents)
        For i As Integer = 0 To threadCount - 1
            bufferEvents(i).Close()
        Next

        If files.Count = 1 Then
            ' With one file, the album slot is index 1 and copies the track result.
            results(1) = results(0)
        Else
            ' The album value uses the same -18 offset and pairs it with the highest track peak.
            results(files.Count) = New Decibels(-18 - bs1770_ctx_album_lufs_r128(context), maxPeak)
        End If

        ' Closed only after every task has finished using the context.
        bs1770_ctx_close(context)
        Return results
    End Function


    <DllImport("lib1770.dll", EntryPoint:="bs1770_ctx_open_default", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function bs1770_ctx_open_default(threads As Integer) As IntPtr
    End Function

    <DllImport("lib1770.dll", EntryPoint:="bs1770_ctx_close", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Sub bs1770_ctx_close(ctx As IntPtr)
    End Sub

    <DllImport("lib1770.dll", EntryPoint:="bs1770_ctx_add_samples_i_f32", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Sub bs1770_ctx_add_samples_i_f32(ctx As IntPtr, thread As Integer, rate As Double, channels As Integer, <[In]()> samples As Single(), frames As Integer)
    End Sub

    <DllImport("lib1770.dll", EntryPoint:="bs1770_ctx_track_lufs_r128", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function bs1770_ctx_track_lufs_r128(ctx As IntPtr, thread As Integer) As Double
    End Function

    <DllImport("lib1770.dll", EntryPoint:="bs1770_ctx_album_lufs_r128", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function bs1770_ctx_album_lufs_r128(ctx As IntPtr) As Double
    End Function

End Class
