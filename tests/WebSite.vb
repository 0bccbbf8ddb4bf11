Imports System.Diagnostics

''' <summary>
''' "A web site": Debian's nginx on 127.0.0.1:Port, serving Root from a config written to a temp
''' folder, in one process (no daemon, no workers) that Dispose kills. The access log records each
''' request's client port, Range header, status and time (seconds). Under /slow/ each response goes at 100 KB/s;
''' /queue/ answers 503 with an X-Queue header; /bad/ names a SHA1 (of nothing) no file there has.
''' </summary>
Public Class WebSite
    Implements IDisposable

    Public ReadOnly Port As Integer
    Public ReadOnly Root As String
    Private ReadOnly Dir As String
    Private ReadOnly Server As Process

    Public Sub New(ByVal Port As Integer)
        Me.Port = Port
        Dir = IO.Path.Combine(IO.Path.GetTempPath(), "dalbebex-web-" & Port)
        If IO.Directory.Exists(Dir) Then IO.Directory.Delete(Dir, True)
        Root = IO.Path.Combine(Dir, "www")
        IO.Directory.CreateDirectory(Root)
        IO.File.WriteAllText(IO.Path.Combine(Dir, "nginx.conf"),
            "daemon off; master_process off; pid " & Dir & "/nginx.pid; error_log " & Dir & "/error.log;" & vbLf &
            "events { }" & vbLf &
            "http { log_format r '$remote_port $http_range $status $msec'; access_log " & Dir & "/access.log r;" & vbLf &
            " client_body_temp_path " & Dir & "; proxy_temp_path " & Dir & "; fastcgi_temp_path " & Dir & ";" & vbLf &
            " uwsgi_temp_path " & Dir & "; scgi_temp_path " & Dir & "; types { text/html html; }" & vbLf &
            " server { listen 127.0.0.1:" & Port & "; root " & Root & ";" & vbLf &
            "  location /slow/ { limit_rate 100k; }" & vbLf &
            "  location /queue/ { add_header X-Queue 'position=2,length=3,pollMin=1,pollMax=3' always; return 503 ''; }" & vbLf &
            "  location /bad/ { add_header X-Content-URN urn:sha1:3I42H3S6NNFQ2MSVX7XZKYAYSCX5QBYJ; } } }" & vbLf)
        Server = Process.Start(New ProcessStartInfo("nginx", "-e " & Dir & "/error.log -p " & Dir & " -c " & Dir & "/nginx.conf") With {.UseShellExecute = False})
        Dim Until As DateTime = Now.AddSeconds(10)
        Do
            Try
                Using Client As New Net.Sockets.TcpClient("127.0.0.1", Port)
                End Using
                Exit Do
            Catch ex As Net.Sockets.SocketException
                If Now > Until Then Throw New TimeoutException("nginx did not start")
                Threading.Thread.Sleep(100)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' A file of Size random bytes (from Seed) under Root; returns its bytes.
    ''' </summary>
    Public Function AddFile(ByVal Name As String, ByVal Size As Integer, ByVal Seed As Integer) As Byte()
        Dim Data(Size - 1) As Byte
        Dim Rnd As New Random(Seed)
        Rnd.NextBytes(Data)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.Combine(Root, Name)))
        IO.File.WriteAllBytes(IO.Path.Combine(Root, Name), Data)
        Return Data
    End Function

    Public Function Url(ByVal Name As String) As String
        Return "http://127.0.0.1:" & Port & "/" & Name
    End Function

    ''' <summary>
    ''' The logged requests, one "client-port range status time" line each.
    ''' </summary>
    Public Function Requests() As String()
        Dim Log As String = IO.Path.Combine(Dir, "access.log")
        If Not IO.File.Exists(Log) Then Return New String() {}
        Using Reader As New IO.StreamReader(New IO.FileStream(Log, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
            Return Reader.ReadToEnd().Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Server.HasExited Then Server.Kill()
        Server.WaitForExit()
        IO.Directory.Delete(Dir, True)
    End Sub

End Class
