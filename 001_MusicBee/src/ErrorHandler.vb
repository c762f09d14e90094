' Appends exception reports and plain messages to ErrorLog.dat in the application data folder, and
' shows errors to the user. LogError and LogRawMessage each open the log for appending with no
' sharing. Both therefore take the shared resourceLock so that threads in this process do not
' collide, and any failure while writing is swallowed. ReportError logs through LogError, then
' shows a dialog on the active window's UI thread, or a message box when there is no window.
Imports System.Threading
Imports System.IO
Imports MusicBee.Settings

Friend Class ErrorHandler

    Private Shared lastTick As Long
    Public Shared ErrorLogUrl As Url = FileLocation.BuildUrl(EnvironmentSettings.ApplicationDataPath, "ErrorLog.dat")
    Private Shared ReadOnly resourceLock As New Object

    Public Shared Sub LogError(ByVal ex As Exception)
        ' Thread aborts and thread start failures are dropped, as is a COM exception carrying the
        ' one error code checked below; none of them reach the log.
        If TypeOf ex Is Threading.ThreadAbortException OrElse TypeOf ex Is ThreadStartException Then Return
        Dim comEx = TryCast(ex, System.Runtime.InteropServices.COMException)
        If Not comEx Is Nothing AndAlso comEx.ErrorCode = &H800704C7 Then Return
        Try
            SyncLock resourceLock
                Dim desc As String
                ' When Source begins with "url: ", it is written on its own line ahead of the
                ' exception text.
                If String.IsNullOrEmpty(ex.Source) OrElse Not ex.Source.StartsWith("url: ", StringComparison.Ordinal) Then
                    desc = ex.ToString
                Else
                    desc = ex.Source & Environment.NewLine & ex.ToString
                End If
                Using fs As FileStream = Win32.NativeIO.File.OpenWriteStream(ErrorLogUrl, FileMode.Append, FileAccess.Write, FileShare.None, 4096, False)
                    Using sw As StreamWriter = New StreamWriter(fs)
                        ' Each entry is a line of timestamp, OS version, product version and
                        ' description, then a blank line separating entries.
                        sw.WriteLine(Now & " - " & Environment.OSVersion.Version.ToString & " - " & Application.ProductVersion & " - " & desc)
                        sw.WriteLine()
                        sw.Close()
                    End Using
                End Using
            End SyncLock
        Catch
        End Try
    End Sub
    Public Shared Sub LogMessage(ByVal message As String)
        LogRawMessage(Now.ToString & " - " & message)
    End Sub
    ''' <summary>
    ''' Writes the message exactly as given, with no timestamp or blank line; LogMessage adds the
    ''' timestamp.
    ''' </summary>
    Public Shared Sub LogRawMessage(ByVal message As String)
        Try
            SyncLock resourceLock
                Using fs As FileStream = Win32.NativeIO.File.OpenWriteStream(ErrorLogUrl, FileMode.Append, FileAccess.Write, FileShare.None, 4096, False)
                    Using sw As StreamWriter = New StreamWriter(fs)
                        sw.WriteLine(message)
                    End Using
                End Using
                lastTick = Now.Ticks
            End SyncLock
        Catch
        End Try
    End Sub
    Public Shared Sub ReportError(ByVal ex As Exception, Optional ByVal message As String = Nothing)
        Try
            Dim source = MusicBeeApplication.ActiveWindow
            ' An AbortStartupException only shows its message and is not logged; a
            ' ThreadAbortException is neither logged nor shown.
            If TypeOf ex Is AbortStartupException Then
                Controls.ConfirmationDialog.ShowError(ex.Message)
            ElseIf TypeOf ex IsNot ThreadAbortException Then
                LogError(ex)
                Dim uiInvoker As MethodInvoker = Sub()
                                                     If message Is Nothing Then
                                                         ErrorDialog.ShowException(source, ex)
                                                     Else
                                                         Controls.ConfirmationDialog.ShowError(message)
                                                     End If
                                                 End Sub
                ' With no active window, a plain MessageBox appears and the log then opens in
                ' Notepad (where there is one). The message argument is ignored on this path.
                If source Is Nothing Then
                    MessageBox.Show(ex.Message, "MusicBee Startup Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Process.Start("notepad.exe", """" & ErrorLogUrl & """")
                ElseIf Not source.IsHandleCreated OrElse Not source.InvokeRequired Then
                    uiInvoker.Invoke()
                Else
                    source.Invoke(uiInvoker)
                End If
            End If
        Catch
        End Try
    End Sub
End Class

''' <summary>
''' Its message is a translated lead-in, a line break, then the caller's text.
''' </summary>
Friend NotInheritable Class AbortStartupException
    Inherits Exception
    Public Sub New(message As String)
        MyBase.New(Localisation.GetTranslation("Main.msg.UtsMdttfe", "Unable to start MusicBee due to the following error:") & Environment.NewLine & message)
    End Sub
End Class
