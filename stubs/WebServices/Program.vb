' Stand-in for the web services the player calls. The player can't reach them here (no internet),
' so this console program, run with mono, answers them on a local port that the player uses as its
' HTTP proxy (Preferences > Internet). A plain http request arrives as a proxy GET/POST with the
' whole url; an https request arrives as CONNECT host:443, and the tunnel is answered as a TLS
' server with a certificate for that host signed by the stand-in's own certificate authority
' (written to ca.crt in the state folder, to be trusted with `cert-sync --user`). Each service is
' answered from the small files in WebServicesData/ (see Services.vb, LastFm.vb); what it is sent (sessions,
' scrobbles, loves, bans) is kept in the state folder. One log line per request, on the console and
' in requests.log in the state folder.
'
'   mono WebServices.exe --port 8622 --state /tmp/mbws [--data folder]
'
' --port 0 takes a free port. The first line written is "listening on 127.0.0.1:PORT".
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program

    Friend StateFolder As String
    Friend DataFolder As String
    Private ReadOnly logLock As New Object
    Private logPath As String

    Function Main(args As String()) As Integer
        Dim port As Integer = 8622
        DataFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WebServicesData")
        For i As Integer = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : port = Integer.Parse(args(i + 1))
                Case "--state" : StateFolder = Path.GetFullPath(args(i + 1))
                Case "--data" : DataFolder = Path.GetFullPath(args(i + 1))
            End Select
        Next
        If StateFolder Is Nothing Then
            Console.Error.WriteLine("usage: mono WebServices.exe --port PORT --state FOLDER [--data FOLDER]")
            Return 2
        End If
        Directory.CreateDirectory(StateFolder)
        logPath = Path.Combine(StateFolder, "requests.log")
        Certificates.Load(StateFolder)
        Catalogue.Load(DataFolder)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & DirectCast(listener.LocalEndpoint, IPEndPoint).Port)
        Console.WriteLine("certificate authority: " & Path.Combine(StateFolder, "ca.crt"))
        Console.Out.Flush()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim connection As New Thread(Sub() Proxy.Serve(client)) With {.IsBackground = True}
            connection.Start()
        Loop
    End Function

    ''' <summary>One line per request: time, method, url, status, bytes answered and what was done.</summary>
    Friend Sub Log(line As String)
        line = DateTime.Now.ToString("HH:mm:ss.fff") & " " & line
        SyncLock logLock
            Console.WriteLine(line)
            Console.Out.Flush()
            File.AppendAllText(logPath, line & vbLf)
        End SyncLock
    End Sub

End Module
