' Stand-in for a Gnutella2 web cache (a GWebCache server on the internet), which the program's
' discovery asks for hubs (Discovery/DiscoverySession.vb, GET <cache>?client=..&version=..
' &net=gnutella2&get=1). A small HTTP server on the loopback address and port given first on its
' command line. It knows the hubs ("ip:port") and the other caches ("http://...") named after that
' on its command line, and those reported to it with update=1&ip=ip:port&url=http://...
' A get=1 for net=gnutella2 is answered with one "H|ip:port|age in seconds" line per hub and one
' "U|url" line per other cache.
Namespace WebCache

    ''' <summary>
    ''' Main registers each command-line hub or cache through Add, then accepts connections forever
    ''' and hands each one to a thread-pool worker running Serve. Serve reads the request line and
    ''' skips the headers up to the blank line, then splits the target's query string with Query and
    ''' builds the body with Answer. Every response is sent with Connection: close, so each
    ''' connection carries one request. Hubs and Caches are reached from several workers at once and
    ''' are guarded by a single lock on Hubs, which both Add and Answer's get branch take.
    ''' </summary>
    Public Module WebCache

        Private ReadOnly Hubs As New Dictionary(Of String, DateTime)
        Private ReadOnly Caches As New List(Of String)

        Public Sub Main(ByVal Args() As String)
            Dim Here As IPEndPoint = ParseEndPoint(Args(0))
            For i As Integer = 1 To Args.Length - 1
                If Not Add(Args(i)) Then Console.WriteLine("ignored: " & Args(i))
            Next
            Dim Listener As New TcpListener(Here)
            Listener.Start()
            Console.WriteLine("web cache on http://" & Here.ToString & "/ knows " & Hubs.Count & " hubs, " & Caches.Count & " caches")
            Do
                Dim Client As TcpClient = Listener.AcceptTcpClient()
                ThreadPool.QueueUserWorkItem(AddressOf Serve, Client)
            Loop
        End Sub

        ''' <summary>
        ''' A hub "ip:port" or a cache "http://..."; False when it is neither.
        ''' </summary>
        Private Function Add(ByVal Item As String) As Boolean
            SyncLock Hubs
                If Item.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then
                    If Not Caches.Contains(Item) Then Caches.Add(Item)
                    Return True
                End If
                Dim Hub As IPEndPoint = ParseEndPoint(Item)
                If Hub Is Nothing Then Return False
                Hubs(Hub.ToString) = Now
                Return True
            End SyncLock
        End Function

        Private Function ParseEndPoint(ByVal Text As String) As IPEndPoint
            Dim Parts() As String = Text.Split(":"c)
            Dim Address As IPAddress = Nothing
            Dim Port As Integer
            If Parts.Length <> 2 OrElse Not IPAddress.TryParse(Parts(0), Address) OrElse Not Integer.TryParse(Parts(1), Port) Then Return Nothing
            If Port < 1 Or Port > 65535 Then Return Nothing
            Return New IPEndPoint(Address, Port)
        End Function

        Private Sub Serve(ByVal State As Object)
            Using Client As TcpClient = CType(State, TcpClient)
                Try
                    Client.ReceiveTimeout = 10000
                    Dim Stream As NetworkStream = Client.GetStream()
                    Dim Reader As New IO.StreamReader(Stream, Encoding.ASCII)
                    Dim RequestLine As String = Reader.ReadLine()
                    Do
                        Dim Header As String = Reader.ReadLine()
                        If Header Is Nothing OrElse Header = "" Then Exit Do
                    Loop
                    Console.WriteLine(Client.Client.RemoteEndPoint.ToString & " " & RequestLine)
                    Dim Status As String = "200 OK"
                    Dim Body As String
                    Dim Words() As String = If(RequestLine, "").Split(" "c)
                    If Words.Length < 2 OrElse Words(0) <> "GET" Then
                        Status = "405 Method Not Allowed"
                        Body = "ERROR: Method not allowed" & vbCrLf
                    Else
                        Body = Answer(Query(Words(1)))
                    End If
                    Dim Bytes() As Byte = Encoding.ASCII.GetBytes(Body)
                    Dim Head As String = "HTTP/1.1 " & Status & vbCrLf & "Content-Type: text/plain" & vbCrLf & _
                        "Content-Length: " & Bytes.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf
                    Stream.Write(Encoding.ASCII.GetBytes(Head), 0, Head.Length)
                    Stream.Write(Bytes, 0, Bytes.Length)
                Catch ex As Exception
                    Console.WriteLine("request failed: " & ex.Message)
                End Try
            End Using
        End Sub

        Private Function Query(ByVal Target As String) As Dictionary(Of String, String)
            Dim Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim At As Integer = Target.IndexOf("?"c)
            If At < 0 Then Return Values
            For Each Pair As String In Target.Substring(At + 1).Split("&"c)
                Dim Eq As Integer = Pair.IndexOf("="c)
                If Eq > 0 Then Values(Pair.Substring(0, Eq)) = Uri.UnescapeDataString(Pair.Substring(Eq + 1).Replace("+", " "))
            Next
            Return Values
        End Function

        Private Function Answer(ByVal Values As Dictionary(Of String, String)) As String
            Dim Net As String = Nothing
            If Not Values.TryGetValue("net", Net) OrElse Not Net.Equals("gnutella2", StringComparison.OrdinalIgnoreCase) Then
                Return "ERROR: Network Not Supported" & vbCrLf
            End If
            Dim Text As New StringBuilder
            If Values.ContainsKey("ping") Then Text.Append("I|pong|DalbeBex web cache stand-in|gnutella2" & vbCrLf)
            If Values.ContainsKey("update") Then
                Dim Ok As Boolean = True
                If Values.ContainsKey("ip") Then Ok = Add(Values("ip"))
                If Values.ContainsKey("url") Then Ok = Ok And Values("url").StartsWith("http://", StringComparison.OrdinalIgnoreCase) AndAlso Add(Values("url"))
                Text.Append(If(Ok, "I|update|OK", "I|update|WARNING|Rejected") & vbCrLf)
            End If
            If Values.ContainsKey("get") Then
                SyncLock Hubs
                    For Each Hub As KeyValuePair(Of String, DateTime) In Hubs
                        Text.Append("H|" & Hub.Key & "|" & CInt(Now.Subtract(Hub.Value).TotalSeconds) & vbCrLf)
                    Next
                    For Each Cache As String In Caches
                        Text.Append("U|" & Cache & vbCrLf)
                    Next
                End SyncLock
            End If
            If Text.Length = 0 Then Text.Append("ERROR: Invalid command" & vbCrLf)
            Return Text.ToString
        End Function

    End Module

End Namespace
