' Appends exception reports and plain text lines to one log file in the application data folder.
' Every write goes through one shared lock, so entries from several threads do not interleave.
' Exception logging skips cancellation-style and thread-start exceptions and one specific COM
' error code. On out-of-memory errors it forces a collection with large-object-heap compaction
' before it touches the file. ShowStartupError logs first and then shows the error through an
' error report form or a message dialog; when no form is active it opens the log in an external
' editor and shows a message box.
Imports System.IO
Imports System.Runtime
Imports System.Runtime.InteropServices
Imports System.Threading

Friend NotInheritable Class ErrorLog
    Public Shared ErrorLogPath As FilePath2 = TempFiles.ResolveFile(AppEnvironment.DataFolder, "ErrorLog.dat")
    ''' <summary>
    ''' Shared by WriteExceptionToLog and WriteLogLine, so an exception entry and a plain line can
    ''' never be written into the file at the same moment.
    ''' </summary>
    Private Shared ReadOnly LogLock As Object = New Object

    Public Sub New()
    End Sub

    Public Shared Sub WriteExceptionToLog(ByVal ex As Exception)
        ' Aborts, thread-start failures and cancellations are treated as normal control flow and
        ' never reach the log.
        If Not TypeOf ex Is ThreadAbortException AndAlso Not TypeOf ex Is ThreadStartException AndAlso Not TypeOf ex Is OperationCanceledException Then
            If Not TypeOf ex Is COMException OrElse DirectCast(ex, COMException).ErrorCode <> -2147023673 Then
                If TypeOf ex Is OutOfMemoryException Then
                    ' Compaction is requested for the next collection only, and the collection
                    ' frees memory before the strings and file stream below are allocated.
                    GCSettings.LargeObjectHeapCompactionMode = GCLargeObjectHeapCompactionMode.CompactOnce
                    GC.Collect()
                End If
                Try
                    SyncLock LogLock
                        Dim text As String
                        ' A Source that starts with "url: " is written as its own line above the
                        ' exception text; any other Source is left to ToString.
                        If String.IsNullOrEmpty(ex.Source) OrElse Not ex.Source.StartsWith("url: ", StringComparison.Ordinal) Then
                            text = ex.ToString()
                        Else
                            text = ex.Source & Environment.NewLine & ex.ToString()
                        End If
                        Using stream As FileStream = FileServices.FileServices.FileService.OpenFile(ErrorLogPath, FileMode.Append, FileAccess.Write, FileShare.None, 4096, False)
                            Using writer As New StreamWriter(stream)
                                ' Entry layout is timestamp, OS version, product version, then "P
                                ' - " when portable or "D - " otherwise, then the exception text,
                                ' followed by a blank separator line.
                                writer.WriteLine(CStr(Now) & " - " & Environment.OSVersion.Version.ToString() & " - " & Application.ProductVersion & If(AppEnvironment.IsPortable, "P - ", "D - ") & text)
                                writer.WriteLine()
                                writer.Close()
                            End Using
                        End Using
                    End SyncLock
                Catch
                End Try
            End If
        End If
    End Sub

    Public Shared Sub LogWithTimestamp(ByVal message As String)
        WriteLogLine(Now.ToString() & " - " & message)
    End Sub

    ''' <summary>
    ''' Writes the raw line with no header and no blank line after it; any failure is swallowed, so
    ''' logging never throws to the caller.
    ''' </summary>
    Public Shared Sub WriteLogLine(ByVal line As String)
        Try
            SyncLock LogLock
                Using writer As New StreamWriter(CStr(ErrorLogPath), True)
                    writer.WriteLine(line)
                End Using
            End SyncLock
        Catch
        End Try
    End Sub

    Public Shared Sub ShowStartupError(ByVal ex As Exception, ByVal message As String)
        Try
            If Not TypeOf ex Is ThreadAbortException AndAlso Not TypeOf ex Is OperationCanceledException Then
                If TypeOf ex Is OutOfMemoryException Then
                    GCSettings.LargeObjectHeapCompactionMode = GCLargeObjectHeapCompactionMode.CompactOnce
                    GC.Collect()
                End If
                Dim owner As Form = Program.GetActiveForm()
                WriteExceptionToLog(ex)
                ' For access-denied, missing file or folder, and file-access errors, the caller's
                ' message is replaced by the exception's own message.
                If TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is FileNotFoundException OrElse TypeOf ex Is DirectoryNotFoundException OrElse TypeOf ex Is FileServices.FileServices.FileAccessError Then
                    message = ex.Message
                End If
                Dim showError As MethodInvoker = Sub()
                                                     ' A Nothing message selects the full error report
                                                     ' form; any text selects the simple error dialog.
                                                     If message Is Nothing Then
                                                         ErrorReportForm.ShowError(owner, ex)
                                                     Else
                                                         MessageDialog.ShowError(message)
                                                     End If
                                                 End Sub
                ' With no active form there is no window to show a dialog on, so the log is opened
                ' in an external editor and a plain message box shows the exception message.
                If owner Is Nothing Then
                    Process.Start("notepad.exe", """" & ErrorLogPath & """")
                    MessageBox.Show(ex.Message, "MusicBee Startup Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                ElseIf Not owner.IsHandleCreated OrElse Not owner.InvokeRequired Then
                    showError.Invoke()
                Else
                    owner.Invoke(showError)
                End If
            End If
        Catch
        End Try
    End Sub
End Class
