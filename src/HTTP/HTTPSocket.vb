Imports System.Text
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Namespace HTTP
''' <summary>
''' Wraps one TCP socket for either side of an HTTP-style exchange. As a client, DoRequest connects
''' and sends a GET or PUSH line; for GET it then parses the status line and headers into Response.
''' As a server, DoGetRequest parses an incoming request into Request, and DoSendResponse writes the
''' reply header. Results come back only through the paired Succeeded and Failed events. Most
''' failure paths close the socket first, and after that every public Do method throws
''' SocketException.
''' </summary>
Public Class HTTPSocket
    ''' <summary>
    ''' Classifies the request target by its first byte in ReadRequestCallback. Unrecognized is the
    ''' zero value, so it stays in place only when no byte of the target was seen.
    ''' </summary>
    Public Enum URITypes
        Unrecognized
        None
        AbsoluteURI
        AbsolutePath
    End Enum

    ''' <summary>
    ''' Header-level view of an HTTP response. ReadResponse fills it when this side is the client;
    ''' the caller supplies it to DoSendResponse when this side is the server.
    ''' </summary>
    Public Structure ResponseStruct
        Public HTTPVersion As String
        ''' <summary>
        ''' The code is parsed as any integer and cast, so a code with no named HttpStatusCode
        ''' member is still kept as its number.
        ''' </summary>
        Public StatusCode As Net.HttpStatusCode
        Public StatusText As String
        Public Headers As WebHeaderCollection
        ''' <summary>
        ''' After parsing, holds an HTTPStream over the socket, seeded with any body bytes that
        ''' arrived together with the headers. After a sent response it is built with no seed bytes.
        ''' </summary>
        Public ResponseStream As Stream
        ''' <summary>
        ''' ReadResponse sets this only when the Connection header equals "Keep-Alive" exactly.
        ''' SendResponse reads it to choose the Connection header when none is set.
        ''' </summary>
        Public KeepAlive As Boolean

        ''' <summary>
        ''' Creates the header collection so a caller can add headers straight away. SendResponse
        ''' indexes Response.Headers without a null check, so a structure whose Headers were never
        ''' created cannot be sent.
        ''' </summary>
        Public Sub New(ByVal StatusCode As HttpStatusCode)
            Headers = New WebHeaderCollection()
        End Sub
    End Structure

    ''' <summary>
    ''' States of the response parser, in the order a status line and its headers pass through them.
    ''' HTTPSignature is the zero value, so a freshly created ResponseInfoStructure starts there.
    ''' </summary>
    Public Enum ResponseStateEnum
        HTTPSignature
        HTTPVersion
        HTTPCode
        HTTPText
        HeaderName
        HeaderValue
    End Enum

    ''' <summary>
    ''' States of the request parser. Method is the zero value, so each new RequestInfoStructure
    ''' starts by reading the method token. Method leads to TheURI, PushGUID or GivGUID. TheURI
    ''' leads to HTTPVersion, and then HeaderName and HeaderValue alternate until a blank line.
    ''' </summary>
    Public Enum RequestStateEnum
        Method
        TheURI
        HTTPSignature
        HTTPVersion
        PushGUID
        GivGUID
        HeaderName
        HeaderValue
    End Enum

    ''' <summary>
    ''' Reason passed with every Failed event. Internal covers socket-state errors and resolver
    ''' exceptions; Connect covers EndConnect failures; DNS covers an empty address list; Transmit
    ''' covers send and receive errors and the request timeout; Timeout covers the response timeout;
    ''' Protocol covers malformed or refused data.
    ''' </summary>
    Public Enum FailureReasonEnum
        [Internal]
        Connect
        DNS
        Transmit
        Timeout
        Protocol
    End Enum

    ''' <summary>
    ''' Scratch state for ReadResponse. Bytes are received into Buffer and scanned from
    ''' BufferReadPos up to BufferWritePos. The current token builds up in OutBuffer, so a token
    ''' split across two receives is continued after Buffer is refilled.
    ''' </summary>
    Public Structure ResponseInfoStructure
        Public Buffer() As Byte                             ' Headers and Content
        Public BufferWritePos As Integer                    ' What is the next position in Buffer() that receives data
        Public BufferReadPos As Integer                     ' What is the next position in Buffer() that is unscanned
        Public CurrentState As ResponseStateEnum            ' What is the current state we are reading this server's response
        Public OutBuffer() As Byte                          ' A buffer that holds the token being parsed
        Public OutBufferWritePos As Integer                 ' What is the next position in OutBuffer that receives data
        Public TheName As String                            ' A place to put the last Header Name we processed
        ''' <summary>
        ''' Time of the last receive that returned bytes; the idle timeout is measured from here.
        ''' </summary>
        Public LastDataReceived As DateTime
    End Structure

    ''' <summary>
    ''' Same layout as ResponseInfoStructure, used by GetRequest and ReadRequestCallback for the
    ''' incoming request. URIType records the kind of target announced by the first byte of the URI.
    ''' </summary>
    Public Structure RequestInfoStructure
        Public Buffer() As Byte                             ' Headers and Content
        Public BufferWritePos As Integer                    ' What is the next position in Buffer() that receives data
        Public BufferReadPos As Integer                     ' What is the next position in Buffer() that is unscanned
        Public CurrentState As RequestStateEnum             ' What is the current state we are reading this server's response
        Public OutBuffer() As Byte                          ' A buffer that holds the token being parsed
        Public OutBufferWritePos As Integer                 ' What is the next position in OutBuffer that receives data
        Public URIType As URITypes
        Public TheName As String                            ' A place to put the last Header Name we processed
        Public LastDataReceived As DateTime
    End Structure

    ''' <summary>
    ''' For an outgoing request, the caller fills Method, MyURI, KeepAlive, HTTPVersion, PushGUID
    ''' and headers before calling DoRequest. For an incoming request, ReadRequestCallback fills it
    ''' and leaves unread fields at their defaults.
    ''' </summary>
    Public Structure RequestStruct
        Public HTTPVersion As String
        Public Method As String
        Public PushGUID As String
        Public GivGUID As String
        Public KeepAlive As Boolean
        Public Headers As WebHeaderCollection
        Public MyURI As Uri
        ''' <summary>
        ''' HTTPStream over the socket, seeded with the bytes that followed the request headers in
        ''' the last buffer read.
        ''' </summary>
        Public RequestStream As Stream
    End Structure

    ''' <summary>
    ''' Capacity of the receive buffer for the response. Each refill starts at index 0 and asks
    ''' Receive for up to the full length.
    ''' </summary>
    Private Const ResponseBufferSize As Integer = 10248
    ''' <summary>
    ''' Starting size of the token buffer. It doubles whenever a token fills it, for example from
    ''' 2048 to 4096, so long header values are not cut off.
    ''' </summary>
    Private Const ResponseOutBufferSize As Integer = 2048
    ''' <summary>
    ''' Idle limit in seconds. It is passed to Poll as 15 * 1000000 = 15,000,000 microseconds and
    ''' compared with the time since the last byte arrived.
    ''' </summary>
    Private Const MaxResponseWaitSeconds As Integer = 15
    ''' <summary>
    ''' Request-side counterparts of the response sizes and limit, used by GetRequest and
    ''' ReadRequestCallback.
    ''' </summary>
    Private Const RequestBufferSize As Integer = 10248
    Private Const RequestOutBufferSize As Integer = 2048
    Private Const MaxRequestWaitSeconds As Integer = 15
    ''' <summary>
    ''' GetRequest and ReadResponse assign fresh structures with new header collections at the start
    ''' of each read. A header collection obtained earlier is therefore not the one filled
    ''' afterwards.
    ''' </summary>
    Public Request As RequestStruct
    Public Response As ResponseStruct
    ''' <summary>
    ''' Remote endpoint. It comes from the accepted socket, from the address DoRequest resolves, or
    ''' from RemoteEndPoint when an existing connection is reused or a response is sent.
    ''' </summary>
    Private HostProp As Net.IPEndPoint
    ''' <summary>
    ''' The one socket used by every operation. Close disposes it, and each HTTPStream handed out
    ''' wraps this same socket.
    ''' </summary>
    Private MySocket As Socket
    ''' <summary>
    ''' Set by Close and never cleared. The public Do methods check it and throw SocketException
    ''' rather than use a closed socket.
    ''' </summary>
    Private IsClosed As Boolean

    Private ResponseInfo As ResponseInfoStructure
    Private RequestInfo As RequestInfoStructure

    ''' <summary>
    ''' SendResponse and its callback raise the SendResponse pair. DoGetRequest and the request
    ''' parser raise the GetRequest pair. DoRequest and the code it starts raise the Request pair.
    ''' Events raised from asynchronous callbacks arrive on a thread-pool thread, not the caller's.
    ''' </summary>
    Public Event DoSendResponseFailedCallBack(ByVal TheHTTPSocket As HTTPSocket, ByVal Reason As FailureReasonEnum, ByVal Description As String)
    Public Event DoSendResponseSucceededCallBack(ByVal TheHTTPSocket As HTTPSocket)
    Public Event DoGetRequestFailedCallBack(ByVal TheHTTPSocket As HTTPSocket, ByVal Reason As FailureReasonEnum, ByVal Description As String)
    Public Event DoGetRequestSucceededCallBack(ByVal TheHTTPSocket As HTTPSocket)
    Public Event DoRequestFailedCallBack(ByVal TheHTTPSocket As HTTPSocket, ByVal Reason As FailureReasonEnum, ByVal Description As String)
    Public Event DoRequestSucceededCallBack(ByVal TheHTTPSocket As HTTPSocket)
    ''' <summary>
    ''' Performance-counter readings used only by DebugWriteSpeed. ar is read before each speed line
    ''' is written and at after it.
    ''' </summary>
    Private ar, at As Long

#Region "Properties"
    ''' <summary>
    ''' Returns the stored endpoint. On a socket from the parameterless constructor this is Nothing
    ''' until DoRequest has chosen an address.
    ''' </summary>
    Public ReadOnly Property Host() As Net.IPEndPoint
        Get
            Host = HostProp
        End Get
    End Property
#End Region

#Region "Methods"
    ' Checks for available data that can be read
    Function AvailableRead() As Boolean
        ' Socket.Available is the number of bytes already received and waiting, so any nonzero
        ' count means a read would not block. A closed or reset socket throws on access, and that
        ' is reported as no data.
        Try
            AvailableRead = (MySocket.Available <> 0)
        Catch ex As Exception
            ' remote host closed connection or RST
            AvailableRead = False
        End Try
    End Function

    ' Creates a new HTTP Socket that was listening and got a request
    Public Sub New(ByVal TheSocket As Socket)
        ' This socket will do a GetMethod because someone asked us to
        MySocket = TheSocket
        ' A header collection is created so Request.Headers is usable before any request is read.
        ' GetRequest replaces both later.
        Request = New RequestStruct
        Request.Headers = New WebHeaderCollection()
        ' The remote endpoint of an accepted socket is the peer. The cast assumes an IP socket.
        HostProp = CType(TheSocket.RemoteEndPoint, IPEndPoint)
    End Sub

    ' Creates a new socket that will make an HTTP request
    Public Sub New()
        ' IPv4 TCP stream socket. The later synchronous Send, Poll and Receive calls in
        ' SendRequest and ReadResponse rely on blocking mode.
        MySocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        MySocket.Blocking = True
        Request = New RequestStruct
        Request.Headers = New WebHeaderCollection()
    End Sub

    ''' <summary>
    ''' IsClosed is set first, so it is recorded even when closing the socket throws. That exception
    ''' is swallowed, so Close can safely be reached again from any later failure path.
    ''' </summary>
    Public Sub Close()
        IsClosed = True
        Try
            MySocket.Close()
        Catch ex As Exception
            ' if Already closed do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Entry point for outgoing requests; Request.Method and Request.MyURI must be set. If the
    ''' socket is not connected yet, it resolves the host, starts an asynchronous connect and
    ''' returns at once, and ConnectCallback then sends and reads. If the socket is already
    ''' connected from an earlier exchange, it waits until the socket is writable and sends through
    ''' BeginSend, and WriteRequestCallback continues from there.
    ''' </summary>
    Public Sub DoRequest()
        ' Call me to set up the request
        Dim ia As IAsyncResult
        Dim TheHostName As IPHostEntry
        Dim TheIP As IPAddress = Nothing

        ' After Close the socket is unusable, so the call fails by throwing instead of raising an
        ' event.
        If IsClosed Then Throw New Sockets.SocketException()
        ' Resolve the DNS name to an IP address
        Dim tmpConnected As Boolean
        ' Reading Connected on a disposed socket throws; that is reported as an Internal failure.
        Try
            tmpConnected = (MySocket.Connected)
        Catch ex As Exception
            Close()
            RaiseEvent DoRequestFailedCallBack(Me, FailureReasonEnum.Internal, "Error determining connect state")
            Exit Sub
        End Try
        If Not tmpConnected Then
            ' Only a DNS host name or a dotted IPv4 literal yields an address here. A name goes
            ' through the resolver, while a literal is parsed directly.
            Select Case Request.MyURI.HostNameType
                Case UriHostNameType.Dns
                    Try
                        ' The first address returned is used. No other address is tried if
                        ' connecting to it fails.
                        TheHostName = Dns.Resolve(Request.MyURI.Host)
                        If TheHostName.AddressList.Length > 0 Then
                            TheIP = TheHostName.AddressList(0)
                        Else
                            Close()
                            RaiseEvent DoRequestFailedCallBack(Me, FailureReasonEnum.DNS, "Cannot resolve DNS name.")
                            Exit Sub
                        End If
                    Catch se As SocketException
                        ' A resolver exception is reported as Internal, unlike an empty address
                        ' list, which is reported as DNS.
                        RaiseEvent DoRequestFailedCallBack(Me, FailureReasonEnum.Internal, "Failure attempting to resolve DNS name.")
                        Exit Sub
                    End Try
                Case UriHostNameType.IPv4
                    TheIP = IPAddress.Parse(Request.MyURI.Host)
                Case Else
            End Select
            ' Uri.Port gives the scheme default when the URI names no port, for example 80 for
            ' http.
            HostProp = New IPEndPoint(TheIP, Request.MyURI.Port)
            ' Set up the connection and wait
            Try
                ' BeginConnect returns immediately. The connect result and everything after it run
                ' in ConnectCallback on a thread-pool thread. Host is the endpoint just stored in
                ' HostProp.
                ia = MySocket.BeginConnect(Host, AddressOf ConnectCallback, Nothing)
            Catch ex As Exception
                Close()
                RaiseEvent DoRequestFailedCallBack(Me, FailureReasonEnum.Internal, "Failed attempting to Connect")
                Exit Sub
            End Try
        Else
            ' already connected
            HostProp = CType(MySocket.RemoteEndPoint, IPEndPoint)
            Dim tmpConnWritable As Boolean
            Try
                ' Poll with -1 microseconds waits without limit until the socket can be written,
                ' so this call can block the caller on a stalled connection.
                tmpConnWritable = MySocket.Poll(-1, SelectMode.SelectWrite)
            Catch ex As Exception
                Close()
                RaiseEvent DoRequestFailedCallBack(Me, FailureReasonEnum.Internal, "Error determining connect state")
                Exit Sub
            End Try
            If tmpConnWritable Then
                ' True selects the BeginSend path, so this branch returns to the caller before the
                ' response is read.
                SendRequest(True)
            Else
                Close()
                RaiseEvent DoRequestFailedCallBack(Me, FailureReasonEnum.Internal, "Socket already connected, but not writable.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Completes the connect begun in DoRequest; EndConnect rethrows any connect error, which is
    ''' reported as Connect. On success it sends synchronously. Because this already runs off the
    ''' caller's thread, the send and the response read that follows block only this callback.
    ''' </summary>
    Private Sub ConnectCallback(ByVal ia As IAsyncResult)
        Try
            MySocket.EndConnect(ia)
        Catch ex As Exception
            Close()
            RaiseEvent DoRequestFailedCallBack(Me, FailureReasonEnum.Connect, "Failed to connect")
            Exit Sub
        End Try
        ' Send the Request
        SendRequest(False)
    End Sub

    ''' <summary>
    ''' Builds the request text, sends it, then continues with the reply. IsAsync True uses
    ''' BeginSend and leaves the continuation to WriteRequestCallback; False sends synchronously and
    ''' continues here. Only GET and PUSH are built; any other method throws ApplicationException
    ''' rather than raising a Failed event.
    ''' </summary>
    Private Sub SendRequest(ByVal IsAsync As Boolean)
        Dim TheBytesToSend() As Byte
        Dim RequestText As New StringBuilder(100)
        Dim SendCount As Integer
        ' For GET, the version and the Host, Connection and User-Agent headers are filled in only
        ' when empty, so values the caller set are kept. Reading a missing header returns Nothing,
        ' and in VB Nothing compares equal to "".
        If Request.Method = "GET" Then
            ' Assume it is a simple GET Method and create the header
            If Request.HTTPVersion = "" Then
                Request.HTTPVersion = "1.1"
            End If
            If Request.Headers("Host") = "" Then
                ' Authority includes the port only when it is not the scheme default: "host:8080"
                ' for port 8080, but just "host" for port 80.
                Request.Headers("Host") = Request.MyURI.Authority
            End If
            If Request.Headers("Connection") = "" Then
                ' Request.KeepAlive is used only here, to choose the Connection header that is
                ' sent.
                If Request.KeepAlive Then
                    Request.Headers("Connection") = "Keep-Alive"
                Else
                    Request.Headers("Connection") = "Close"
                End If
            End If
            If Request.Headers("User-Agent") = "" Then
                ' The same PG2UserAgent value serves as the Server header in SendResponse.
                Request.Headers("User-Agent") = PG2UserAgent
            End If
            ' A 0.9 request line has no version token, such as "GET /file?x=1" followed by CRLF;
            ' otherwise the line ends in " HTTP/1.1". PathAndQuery keeps the query string but not
            ' a fragment. Header lines are appended in both cases.
            If Request.HTTPVersion = "0.9" Then
                RequestText.Append(Request.Method & " " & Request.MyURI.PathAndQuery & ControlChars.CrLf)
            Else
                RequestText.Append(Request.Method & " " & Request.MyURI.PathAndQuery & " HTTP/" & Request.HTTPVersion & ControlChars.CrLf)
            End If
            ' WebHeaderCollection.ToString writes each header as "Name: value" followed by CRLF,
            ' then adds a final CRLF. That final CRLF is the blank line that ends the request
            ' header.
            RequestText.Append(Request.Headers.ToString)
        ElseIf Request.Method = "PUSH" Then
            ' Assume it is a Push Response
            RequestText.Append("PUSH guid:" & Request.PushGUID & ControlChars.CrLf)
        Else
            ' Error this must be a new Method we must know about to send it
            Throw New ApplicationException("Method " & Request.Method & " not understood.")
        End If
        ' A PUSH request is the single line "PUSH guid:" plus PushGUID and CRLF, with no headers
        ' and no blank line. ASCII encoding turns any non-ASCII character into "?".
        TheBytesToSend = Encoding.ASCII.GetBytes(RequestText.ToString)
        Try
            If IsAsync Then
                ' Setting up to send via Async Callback
                Dim sendImNow As IAsyncResult = MySocket.BeginSend(TheBytesToSend, 0, TheBytesToSend.Length, SocketFlags.None, AddressOf WriteRequestCallback, Nothing)
            Else
                ' Sending synchronously
                SendCount = MySocket.Send(TheBytesToSend, 0, TheBytesToSend.Length, SocketFlags.None)
            End If
        Catch ex As Exception
            ' A send that throws is a Transmit failure. The socket is closed first, so nothing
            ' further runs on it.
            Close()
            RaiseEvent DoRequestFailedCallBack(Me, FailureReasonEnum.Transmit, "Failed to send request")
            Exit Sub
        End Try
        ' Only the synchronous path continues here; on the BeginSend path, WriteRequestCallback
        ' does this step after EndSend.
        If Not IsAsync Then
            ' PUSH expects no reply, so success is raised as soon as the bytes are out. GET goes
            ' on to parse the status line and headers.
            If Request.Method <> "PUSH" Then
                ' Now that the Request is sent, let's read the response
                ReadResponse()
            Else
                'if Push we are done once we're sent
                RaiseEvent DoRequestSucceededCallBack(Me)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread once BeginSend finishes, and EndSend rethrows any send error.
    ''' It then mirrors the synchronous path: PUSH succeeds at once, and anything else reads the
    ''' response on this callback thread.
    ''' </summary>
    Private Sub WriteRequestCallback(ByVal ia As IAsyncResult)
        Try
            ' Make sure everything went well
            MySocket.EndSend(ia)
        Catch ex As Exception
            Close()
            RaiseEvent DoRequestFailedCallBack(Me, FailureReasonEnum.Transmit, "Failed to send request")
            Exit Sub
        End Try
        ' Now that the Request is sent, let's read the response
        If Request.Method <> "PUSH" Then
            ReadResponse()
        Else
            ' if Push we are done once we 're sent
            RaiseEvent DoRequestSucceededCallBack(Me)
        End If
    End Sub

    ''' <summary>
    ''' Blocking parser for the status line and headers. Each outer pass waits up to 15 seconds for
    ''' data, refills Buffer from index 0, and runs the inner state machine until it needs more
    ''' bytes. Reaching the header end sets TheBufferOK False, which leaves the loop. Bytes after
    ''' the blank line seed an HTTPStream in Response.ResponseStream. Every failure closes the
    ''' socket and raises DoRequestFailedCallBack.
    ''' </summary>
    Private Sub ReadResponse()
        Dim TheByte As Byte
        Dim TheBufferOK, ThePartOK, MoreLines As Boolean
        Dim TheSequentialBufferCount, TheReceivedBytes As Integer
        Dim TheBodyBytes() As Byte
        Dim TheServerName As String
        Dim TheException As Exception
        Dim ts As TimeSpan
        Dim dtnow As DateTime

        ' A fresh structure starts in HTTPSignature with every position at 0, so each call parses
        ' from scratch.
        ResponseInfo = New ResponseInfoStructure
        ResponseInfo.LastDataReceived = Now
        ResponseInfo.OutBuffer = New Byte(ResponseOutBufferSize - 1) {}

        Response = New ResponseStruct
        Response.Headers = New WebHeaderCollection()
        ResponseInfo.Buffer = New Byte(ResponseBufferSize - 1) {}

        TheBufferOK = True
        Do
            ' Resetting both positions discards bytes already consumed. An unfinished token is
            ' kept in OutBuffer, whose write position is not reset here, so that token continues
            ' across the refill.
            ResponseInfo.BufferWritePos = 0
            ResponseInfo.BufferReadPos = 0

            ' Receive bytes into Buffer; waiting no longer than the timeout, so its check is reached
            Try
                TheReceivedBytes = 0
                ' Poll returns True when data is waiting or the peer has closed. Receive then
                ' returns the byte count, or 0 for a closed peer. If Poll times out, nothing is
                ' read and the count stays 0.
                If MySocket.Poll(MaxResponseWaitSeconds * 1000000, SelectMode.SelectRead) Then TheReceivedBytes = MySocket.Receive(ResponseInfo.Buffer, ResponseInfo.BufferWritePos, ResponseInfo.Buffer.Length - ResponseInfo.BufferWritePos, SocketFlags.None)
                ThePartOK = True
            Catch TheException
                Close()
                RaiseEvent DoRequestFailedCallBack(Me, FailureReasonEnum.Transmit, "Failed to receive response")
                Exit Sub
            End Try
            ' The write position was just reset to 0, so it now equals the byte count, for example
            ' 512 after a 512-byte read.
            ResponseInfo.BufferWritePos += TheReceivedBytes
            ' A zero-byte read does not refresh LastDataReceived. Repeated empty reads therefore
            ' end in the Timeout failure once more than 15 seconds have passed since the last
            ' byte. Sleep(0) only gives up the rest of the time slice.
            If TheReceivedBytes Then
                'We're getting new data....
                ResponseInfo.LastDataReceived = Now
            Else
                ' Nothing was received, give something else a shot
                Threading.Thread.Sleep(0)
            End If
            If Not ThePartOK Then
                Close()
                RaiseEvent DoRequestFailedCallBack(Me, FailureReasonEnum.Transmit, "Failed to receive response")
                Exit Sub
            Else
                'Has it been too long since we received a packet?
                dtnow = Now
                ' If the last byte came 15.2 seconds ago, TotalSeconds is 15.2 and the request
                ' fails. At exactly 15.0 it does not, because the test is strictly greater.
                ts = dtnow.Subtract(ResponseInfo.LastDataReceived)
                If ts.TotalSeconds > MaxResponseWaitSeconds Then
                    Close()
                    RaiseEvent DoRequestFailedCallBack(Me, FailureReasonEnum.Timeout, "Timeout on receiving response")
                    Exit Sub
                End If
                ' We have bytes in the buffer try to make sense of them
                Do
                    ' Keep processing the buffer until we need some more data
                    TheSequentialBufferCount = ResponseInfo.BufferWritePos - ResponseInfo.BufferReadPos
                    ' Inner loop for reading through the buffer
                    Select Case ResponseInfo.CurrentState
                        ' The signature needs five unread bytes at once. With fewer, this state
                        ' does nothing, MoreLines is still False from its declaration, and the
                        ' inner loop exits to receive more.
                        Case ResponseStateEnum.HTTPSignature
                            ' HTTP, or nothing
                            If TheSequentialBufferCount >= 5 Then
                                ' Got enough characters for the protocol
                                Array.Copy(ResponseInfo.Buffer, ResponseInfo.BufferReadPos, ResponseInfo.OutBuffer, ResponseInfo.OutBufferWritePos, 5)
                                ResponseInfo.BufferReadPos += 5
                                ' Compares the five bytes with the ASCII codes for "HTTP",
                                ' followed by either a space (32) or "/" (47). A space marks a 0.9
                                ' status line, and "/" marks a versioned one.
                                If ResponseInfo.OutBuffer(0) = 72 And ResponseInfo.OutBuffer(1) = 84 And ResponseInfo.OutBuffer(2) = 84 And ResponseInfo.OutBuffer(3) = 80 And (ResponseInfo.OutBuffer(4) = 32 Or ResponseInfo.OutBuffer(4) = 47) Then
                                    ' "HTTP" + " " or "/" we have an http response
                                    ResponseInfo.OutBufferWritePos = 0
                                    ' For "HTTP/1.1 200 OK", the "/" branch moves to HTTPVersion
                                    ' with BufferReadPos just past the slash, so the version token
                                    ' starts at "1".
                                    If ResponseInfo.OutBuffer(4) = 32 Then
                                        ' " ", Version 0.9
                                        Response.HTTPVersion = "0.9"
                                        ResponseInfo.CurrentState = ResponseStateEnum.HTTPCode
                                    Else
                                        ' "/", Version other
                                        ResponseInfo.CurrentState = ResponseStateEnum.HTTPVersion
                                    End If
                                    ' MoreLines True makes the inner loop run the new state on the
                                    ' same buffer without receiving again.
                                    MoreLines = True
                                Else
                                    Close() ' we do not handle any other protocol
                                    RaiseEvent DoRequestFailedCallBack(Me, FailureReasonEnum.Protocol, "Non HTTP response received.")
                                    Exit Sub
                                End If
                            End If
                        ' Copies bytes up to the next space into OutBuffer. BufferReadPos is the
                        ' For variable, so on Exit For it points at the space and the += 1 skips
                        ' it. If the buffer runs out first, BufferReadPos ends at BufferWritePos
                        ' and the partial token stays in OutBuffer; the next inner pass then finds
                        ' no bytes and asks for more. For "1.1 200" the version is "1.1".
                        Case ResponseStateEnum.HTTPVersion
                            If TheSequentialBufferCount > 0 Then
                                For ResponseInfo.BufferReadPos = ResponseInfo.BufferReadPos To ResponseInfo.BufferWritePos - 1
                                    TheByte = ResponseInfo.Buffer(ResponseInfo.BufferReadPos)
                                    If TheByte <> 32 Then ' not a space
                                        ResponseInfo.OutBuffer(ResponseInfo.OutBufferWritePos) = TheByte
                                        ResponseInfo.OutBufferWritePos += 1
                                        ' Growing the buffer when the write position reaches its
                                        ' length keeps the next write in range. ReDim Preserve
                                        ' keeps the bytes stored so far.
                                        If ResponseInfo.OutBuffer.Length = ResponseInfo.OutBufferWritePos Then
                                            ReDim Preserve ResponseInfo.OutBuffer((ResponseInfo.OutBuffer.Length * 2) - 1)
                                        End If
                                    Else
                                        ' A space we have the HTTP Version
                                        Response.HTTPVersion = Encoding.ASCII.GetString(ResponseInfo.OutBuffer, 0, ResponseInfo.OutBufferWritePos)
                                        MoreLines = True
                                        ResponseInfo.OutBufferWritePos = 0
                                        ResponseInfo.CurrentState = ResponseStateEnum.HTTPCode
                                        ResponseInfo.BufferReadPos += 1
                                        Exit For
                                    End If
                                Next
                            Else
                                ' No unread bytes, so the inner loop ends and another receive
                                ' follows.
                                MoreLines = False
                            End If
                        ' The status code ends at a space, when reason text follows, or at LF,
                        ' when there is none. With LF, the token must end in CR, which is dropped
                        ' before parsing. A non-numeric code fails in Integer.Parse and is
                        ' reported as a Protocol error.
                        Case ResponseStateEnum.HTTPCode
                            If TheSequentialBufferCount > 0 Then
                                For ResponseInfo.BufferReadPos = ResponseInfo.BufferReadPos To ResponseInfo.BufferWritePos - 1
                                    TheByte = ResponseInfo.Buffer(ResponseInfo.BufferReadPos)
                                    If TheByte <> 32 And TheByte <> 10 Then
                                        ' Not a space or newline
                                        ResponseInfo.OutBuffer(ResponseInfo.OutBufferWritePos) = TheByte
                                        ResponseInfo.OutBufferWritePos += 1
                                        If ResponseInfo.OutBuffer.Length = ResponseInfo.OutBufferWritePos Then
                                            ReDim Preserve ResponseInfo.OutBuffer((ResponseInfo.OutBuffer.Length * 2) - 1)
                                        End If
                                    Else
                                        ' A space or newline, We have the HTTP Status Code
                                        If TheByte = 10 Then
                                            ' No status text follows the code
                                            ' let's fix up the outbuffer
                                            If ResponseInfo.OutBufferWritePos = 0 OrElse ResponseInfo.OutBuffer(ResponseInfo.OutBufferWritePos - 1) <> 13 Then
                                                ' Error we need a return character before a newline
                                                Close()
                                                RaiseEvent DoRequestFailedCallBack(Me, FailureReasonEnum.Protocol, "Failed parsing HTTP response")
                                                Exit Sub
                                            End If
                                            Try
                                                ' OutBufferWritePos - 1 drops the trailing CR, so
                                                ' the four stored bytes "204" plus CR parse as 204.
                                                Response.StatusCode = CType(Integer.Parse(Encoding.ASCII.GetString(ResponseInfo.OutBuffer, 0, ResponseInfo.OutBufferWritePos - 1)), HttpStatusCode)
                                            Catch ex As Exception
                                                Close()
                                                RaiseEvent DoRequestFailedCallBack(Me, FailureReasonEnum.Protocol, "Failed parsing HTTP response")
                                                Exit Sub
                                            End Try
                                            MoreLines = True
                                            ResponseInfo.OutBufferWritePos = 0
                                            ' With no reason text the parser goes straight to
                                            ' headers, and StatusText stays Nothing.
                                            ResponseInfo.CurrentState = ResponseStateEnum.HeaderName
                                            ResponseInfo.BufferReadPos += 1
                                        Else
                                            ' A space, the status text follows
                                            Try
                                                ' Here the token holds only the bytes before the
                                                ' space, for example "200", so the whole token is
                                                ' parsed.
                                                Response.StatusCode = CType(Integer.Parse(Encoding.ASCII.GetString(ResponseInfo.OutBuffer, 0, ResponseInfo.OutBufferWritePos)), HttpStatusCode)
                                            Catch ex As Exception
                                                Close()
                                                RaiseEvent DoRequestFailedCallBack(Me, FailureReasonEnum.Protocol, "Failed parsing HTTP response")
                                                Exit Sub
                                            End Try
                                            MoreLines = True
                                            ResponseInfo.OutBufferWritePos = 0
                                            ResponseInfo.CurrentState = ResponseStateEnum.HTTPText
                                            ResponseInfo.BufferReadPos += 1
                                        End If
                                        Exit For
                                    End If
                                Next
                            Else
                                MoreLines = False
                            End If
                        ' Reason text runs to LF and must end with CR, which is dropped: "Not
                        ' Found" plus CR gives "Not Found". Spaces are kept, because only LF ends
                        ' this token.
                        Case ResponseStateEnum.HTTPText
                            If TheSequentialBufferCount > 0 Then
                                For ResponseInfo.BufferReadPos = ResponseInfo.BufferReadPos To ResponseInfo.BufferWritePos - 1
                                    TheByte = ResponseInfo.Buffer(ResponseInfo.BufferReadPos)
                                    If TheByte <> 10 Then
                                        ' Not a newline
                                        ResponseInfo.OutBuffer(ResponseInfo.OutBufferWritePos) = TheByte
                                        ResponseInfo.OutBufferWritePos += 1
                                        If ResponseInfo.OutBuffer.Length = ResponseInfo.OutBufferWritePos Then
                                            ReDim Preserve ResponseInfo.OutBuffer((ResponseInfo.OutBuffer.Length * 2) - 1)
                                        End If
                                    Else
                                        ' An LF with nothing before it, or without CR before it,
                                        ' is a protocol error, so bare-LF line endings are not
                                        ' accepted.
                                        If ResponseInfo.OutBufferWritePos = 0 OrElse ResponseInfo.OutBuffer(ResponseInfo.OutBufferWritePos - 1) <> 13 Then
                                            ' We did not receive a CRLF
                                            Close()
                                            RaiseEvent DoRequestFailedCallBack(Me, FailureReasonEnum.Protocol, "Failed parsing HTTP response")
                                            Exit Sub
                                        End If
                                        Response.StatusText = Encoding.ASCII.GetString(ResponseInfo.OutBuffer, 0, ResponseInfo.OutBufferWritePos - 1)
                                        MoreLines = True
                                        ResponseInfo.OutBufferWritePos = 0
                                        ResponseInfo.BufferReadPos += 1
                                        ResponseInfo.CurrentState = ResponseStateEnum.HeaderName
                                        Exit For
                                    End If
                                Next
                            Else
                                MoreLines = False
                            End If
                        ' A header name ends at a colon. An LF instead means the blank line that
                        ' ends the header block, which arrives as a token of exactly one byte, the
                        ' CR. Any other line without a colon fails. The name is stored exactly as
                        ' received, including any spaces.
                        Case ResponseStateEnum.HeaderName
                            If TheSequentialBufferCount > 0 Then
                                For ResponseInfo.BufferReadPos = ResponseInfo.BufferReadPos To ResponseInfo.BufferWritePos - 1
                                    TheByte = ResponseInfo.Buffer(ResponseInfo.BufferReadPos)
                                    If TheByte <> 58 And TheByte <> 10 Then
                                        ' Not a colon or newline
                                        ResponseInfo.OutBuffer(ResponseInfo.OutBufferWritePos) = TheByte
                                        ResponseInfo.OutBufferWritePos += 1
                                        If ResponseInfo.OutBuffer.Length = ResponseInfo.OutBufferWritePos Then
                                            ReDim Preserve ResponseInfo.OutBuffer((ResponseInfo.OutBuffer.Length * 2) - 1)
                                        End If
                                    Else
                                        ' We've reached a colon or newline
                                        If TheByte = 58 Then
                                            ' a colon, we now have the name
                                            ResponseInfo.TheName = Encoding.ASCII.GetString(ResponseInfo.OutBuffer, 0, ResponseInfo.OutBufferWritePos)
                                            ' The name waits in TheName until its value line
                                            ' completes, because the value is a separate token and
                                            ' may arrive in a later receive.
                                            MoreLines = True
                                            ResponseInfo.OutBufferWritePos = 0
                                            ResponseInfo.BufferReadPos += 1
                                            ResponseInfo.CurrentState = ResponseStateEnum.HeaderValue
                                            Exit For
                                        Else
                                            ' We've reached the end of the response
                                            ' note the ending newline is already read
                                            If ResponseInfo.OutBufferWritePos = 1 AndAlso ResponseInfo.OutBuffer(0) = 13 Then
                                                MoreLines = False
                                                TheBufferOK = False
                                                ResponseInfo.BufferReadPos += 1
                                                Exit For
                                            Else
                                                'Error anything else is bad
                                                Close()
                                                RaiseEvent DoRequestFailedCallBack(Me, FailureReasonEnum.Protocol, "Failed parsing HTTP response")
                                                Exit Sub
                                            End If
                                        End If
                                    End If
                                Next
                            Else
                                MoreLines = False
                            End If
                        ' A value runs to LF and must end with CR, which is dropped. Everything
                        ' after the colon is kept, so for "Content-Length: 42" the text passed to
                        ' Headers.Add begins with the space. Add throws on names or values it does
                        ' not accept, and that is reported as a Protocol error.
                        Case ResponseStateEnum.HeaderValue
                            If TheSequentialBufferCount > 0 Then
                                For ResponseInfo.BufferReadPos = ResponseInfo.BufferReadPos To ResponseInfo.BufferWritePos - 1
                                    TheByte = ResponseInfo.Buffer(ResponseInfo.BufferReadPos)
                                    If TheByte <> 10 Then
                                        ' Not a newline
                                        ResponseInfo.OutBuffer(ResponseInfo.OutBufferWritePos) = TheByte
                                        ResponseInfo.OutBufferWritePos += 1
                                        If ResponseInfo.OutBuffer.Length = ResponseInfo.OutBufferWritePos Then
                                            ReDim Preserve ResponseInfo.OutBuffer((ResponseInfo.OutBuffer.Length * 2) - 1)
                                        End If
                                    Else
                                        If ResponseInfo.OutBufferWritePos = 0 OrElse ResponseInfo.OutBuffer(ResponseInfo.OutBufferWritePos - 1) <> 13 Then
                                            ' We did not receive a CRLF
                                            Close()
                                            RaiseEvent DoRequestFailedCallBack(Me, FailureReasonEnum.Protocol, "Failed parsing HTTP response")
                                            Exit Sub
                                        End If
                                        Try
                                            ' Add appends, so a header repeated in the response
                                            ' has its values combined under one name instead of
                                            ' replacing the first.
                                            Response.Headers.Add(ResponseInfo.TheName, Encoding.ASCII.GetString(ResponseInfo.OutBuffer, 0, ResponseInfo.OutBufferWritePos - 1))
                                        Catch ex As Exception
                                            Close()
                                            RaiseEvent DoRequestFailedCallBack(Me, FailureReasonEnum.Protocol, "Failed parsing HTTP response")
                                            Exit Sub
                                        End Try
                                        MoreLines = True
                                        ResponseInfo.OutBufferWritePos = 0
                                        ResponseInfo.BufferReadPos += 1
                                        ResponseInfo.CurrentState = ResponseStateEnum.HeaderName
                                        Exit For
                                    End If
                                Next
                            Else
                                MoreLines = False
                            End If
                    End Select
                Loop While MoreLines
                ' Not happy with the buffer, we need more, go back for some more
            End If
            ' Loop around for the next buffer full
        Loop While TheBufferOK
        ' We got the headers
        If Response.Headers("Connection") = "Keep-Alive" Then
            ' The comparison is exact and case-sensitive. Any other spelling of the value, or a
            ' missing Connection header, sets KeepAlive False.
            Response.KeepAlive = True
        Else
            Response.KeepAlive = False
        End If

        ' Blacklist of Servers that are skanky
        TheServerName = Response.Headers("Server")
        ' A response whose Server header equals this one fixed string is refused with a Protocol
        ' failure before any body is handed on.
        If TheServerName = "Gnucleus 2.0.1.0 (GnucDNA 1.0.2.6)" Then
            ' This is for giving us a REALLY big file
            Close()
            RaiseEvent DoRequestFailedCallBack(Me, FailureReasonEnum.Protocol, "Blacklisted Server " & TheServerName)
            Exit Sub
        End If

        ' We're in the body, anything in the body is also requested data, put it in a body buffer
        ReDim TheBodyBytes(ResponseInfo.BufferWritePos - ResponseInfo.BufferReadPos - 1)
        ' The body is whatever followed the blank line in the last buffer. With BufferWritePos 300
        ' and BufferReadPos 250, bytes 250 to 299 become a 50-byte array. When the headers end
        ' exactly at the buffer end, ReDim to -1 gives an empty array and Array.Copy copies
        ' nothing.
        Array.Copy(ResponseInfo.Buffer, ResponseInfo.BufferReadPos, TheBodyBytes, 0, ResponseInfo.BufferWritePos - ResponseInfo.BufferReadPos)

        ' Set up the response stream
        Response.ResponseStream = New HTTPStream(MySocket, TheBodyBytes)

        ' The parse buffers are released once their contents are copied out; from here on the
        ' socket is read through ResponseStream.
        ResponseInfo.Buffer = Nothing
        ResponseInfo.OutBuffer = Nothing

        ' Success is raised only after ResponseStream is ready, so handlers can read the body at
        ' once.
        RaiseEvent DoRequestSucceededCallBack(Me)
    End Sub

    ''' <summary>
    ''' Server-side entry point for a socket from the accepting constructor. It checks the
    ''' connection and starts reading a request, then returns after BeginReceive. Parsing and the
    ''' Succeeded or Failed event happen on the receive callback's thread.
    ''' </summary>
    Public Sub DoGetRequest()
        ' Wait for a GET request and setup the structures given the response, RTFM

        ' Wait for the other connection to make a request, RTFM
        If IsClosed Then Throw New Sockets.SocketException()
        ' Connected reports the state as of the last I/O operation. A disposed socket throws,
        ' which is reported as Internal.
        Dim dgrConnected As Boolean
        Try
            dgrConnected = MySocket.Connected
        Catch ex As Exception
            Close()
            RaiseEvent DoGetRequestFailedCallBack(Me, FailureReasonEnum.Internal, "Error determining connected state")
            Exit Sub
        End Try
        If Not dgrConnected Then
            Close()
            RaiseEvent DoGetRequestFailedCallBack(Me, FailureReasonEnum.Internal, "Socket not connected")
        Else
            ' already connected
            HostProp = CType(MySocket.RemoteEndPoint, IPEndPoint)
            GetRequest()
        End If
    End Sub

    ''' <summary>
    ''' Resets the parse state and Request, then posts one asynchronous receive. ReadRequestCallback
    ''' handles those first bytes and does any further reads itself with blocking calls.
    ''' </summary>
    Private Sub GetRequest()
        Dim ia As IAsyncResult

        ' we're connected
        ' read in a request, then don't read in a while
        RequestInfo = New RequestInfoStructure
        RequestInfo.LastDataReceived = Now
        RequestInfo.OutBuffer = New Byte(RequestOutBufferSize - 1) {}
        Request = New RequestStruct
        Request.Headers = New WebHeaderCollection()
        RequestInfo.Buffer = New Byte(RequestBufferSize - 1) {}
        Try
            ' BufferWritePos is 0 in the fresh structure, so this receive may fill the whole
            ' buffer.
            ia = MySocket.BeginReceive(RequestInfo.Buffer, RequestInfo.BufferWritePos, RequestInfo.Buffer.Length - RequestInfo.BufferWritePos, SocketFlags.None, AddressOf ReadRequestCallback, Nothing)
        Catch e As Exception
            Close()
            RaiseEvent DoGetRequestFailedCallBack(Me, FailureReasonEnum.Transmit, "Error attempting to receive request")
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Parses one request, starting from the bytes the asynchronous receive delivered. It then
    ''' keeps reading synchronously under a 15-second idle limit until the header block ends, or,
    ''' for PUSH and GIV, until their single line ends. The method, target, version and headers go
    ''' into Request, and leftover bytes seed RequestStream. Every failure closes the socket and
    ''' raises DoGetRequestFailedCallBack.
    ''' </summary>
    Private Sub ReadRequestCallback(ByVal ia As IAsyncResult)
        Dim TheByte As Byte
        Dim MoreLines, MoreBuffer As Boolean
        Dim TheSequentialBufferCount As Integer
        Dim TheBodyBytes() As Byte
        Dim TheException As Exception
        Dim SendCount As Integer
        Dim TheBufferOK As Boolean = True
        Dim ThePartOK As Boolean
        Dim ts As TimeSpan

        ' MoreBuffer True makes the first pass parse the bytes EndReceive already delivered
        ' instead of receiving again.
        MoreBuffer = True
        ' End the receive and Signal we have data in the Buffer
        ' And process the Buffer
        Try
            ' EndReceive returns the number of bytes received; 0 means the peer closed before
            ' sending anything. SendCount holds that received count.
            SendCount = MySocket.EndReceive(ia)
            ThePartOK = True
        Catch te As Exception
            Close()
            RaiseEvent DoGetRequestFailedCallBack(Me, FailureReasonEnum.Transmit, "Error receiveing request.")
            Exit Sub
        End Try

        ' The write position was 0 before this, so it becomes the byte count.
        RequestInfo.BufferWritePos += SendCount

        ' Reset the last received timeout
        If SendCount <> 0 Then
            ' We are receiving data....
            RequestInfo.LastDataReceived = Now
        Else
            ' No data available, give something else a shot
            Threading.Thread.Sleep(0)
        End If

        ' Parse through what we asked this time
        ' We've got buffer data
        Do
            ' Only passes after the first one refill the buffer. They start at index 0 and use the
            ' same Poll-then-Receive pattern and limit as ReadResponse; a partial token survives
            ' in OutBuffer.
            If Not MoreBuffer Then
                RequestInfo.BufferWritePos = 0
                RequestInfo.BufferReadPos = 0
                ' Receive bytes into Buffer; waiting no longer than the timeout, so its check is reached
                Try
                    SendCount = 0
                    If MySocket.Poll(MaxRequestWaitSeconds * 1000000, SelectMode.SelectRead) Then SendCount = MySocket.Receive(RequestInfo.Buffer, RequestInfo.BufferWritePos, RequestInfo.Buffer.Length - RequestInfo.BufferWritePos, SocketFlags.None)
                    ThePartOK = True
                Catch TheException
                    Close()
                    RaiseEvent DoGetRequestFailedCallBack(Me, FailureReasonEnum.Transmit, "Failed to receive request")
                    Exit Sub
                End Try
                RequestInfo.BufferWritePos += SendCount
                If SendCount Then
                    ' We have new data....
                    RequestInfo.LastDataReceived = Now
                End If
            Else
                ' The first pass uses the data from the asynchronous receive and only clears the
                ' flag, so every later pass receives.
                MoreBuffer = False
            End If

            If Not ThePartOK Then
                ' Transmit failure
                Close()
                RaiseEvent DoGetRequestFailedCallBack(Me, FailureReasonEnum.Transmit, "Failed to receive request")
                Exit Sub
            End If

            'Check that we have not timedout
            ts = Now.Subtract(RequestInfo.LastDataReceived)
            ' If no byte has arrived for 16 seconds, TotalSeconds is 16 and the request fails,
            ' reported as Transmit rather than Timeout.
            If ts.TotalSeconds > MaxRequestWaitSeconds Then
                ' We took to long to send in the first place
                Close()
                RaiseEvent DoGetRequestFailedCallBack(Me, FailureReasonEnum.Transmit, "Timeout on receiving request")
                Exit Sub
            End If

            ' Read the Data in the Buffer
            Do
                ' Inner loop for reading through the buffer
                TheSequentialBufferCount = RequestInfo.BufferWritePos - RequestInfo.BufferReadPos

                ' Each state consumes bytes with BufferReadPos as its For variable, as in
                ' ReadResponse. It sets MoreLines True after finishing a token, and False when
                ' there are no unread bytes.
                Select Case RequestInfo.CurrentState
                    ' This state reads six bytes at once. It accepts "HTTP/" plus one more byte,
                    ' "HTTP" plus CRLF, or a leading CRLF. With fewer than six unread bytes it
                    ' does nothing.
                    Case RequestStateEnum.HTTPSignature
                        ' Check for HTTP, or Nothing
                        If TheSequentialBufferCount >= 6 Then
                            ' Got enough characters for the protocol
                            Array.Copy(RequestInfo.Buffer, RequestInfo.BufferReadPos, RequestInfo.OutBuffer, RequestInfo.OutBufferWritePos, 6)
                            RequestInfo.BufferReadPos += 6
                            If (RequestInfo.OutBuffer(0) = 72 And RequestInfo.OutBuffer(1) = 84 And RequestInfo.OutBuffer(2) = 84 And RequestInfo.OutBuffer(3) = 80 And (RequestInfo.OutBuffer(4) = 13 And RequestInfo.OutBuffer(5) = 10 Or RequestInfo.OutBuffer(4) = 47)) Or (RequestInfo.OutBuffer(0) = 13 And RequestInfo.OutBuffer(1) = 10) Then
                                ' "HTTP" + CRLF Or "HTTP/" or CRLF + CRLF ... We got a signature
                                RequestInfo.OutBufferWritePos = 0
                                ' Positions are rewound so no byte after the accepted prefix is
                                ' lost. For a leading CRLF, six bytes were taken and four are
                                ' given back, leaving BufferReadPos just after the CRLF. For
                                ' "HTTP/1.1", one byte is given back, so the version token starts
                                ' at "1".
                                If RequestInfo.OutBuffer(0) = 13 Then
                                    ' Grapple version 0.9
                                    RequestInfo.BufferReadPos -= 4
                                    Request.HTTPVersion = "0.9"
                                    RequestInfo.CurrentState = RequestStateEnum.HeaderName
                                Else
                                    If RequestInfo.OutBuffer(4) = 47 Then
                                        ' "/" version other than 0.9
                                        RequestInfo.BufferReadPos -= 1
                                        RequestInfo.CurrentState = RequestStateEnum.HTTPVersion
                                    Else
                                        ' Just CRLF, severs newsgroups, treat like Grapple
                                        Request.HTTPVersion = "0.9"
                                        ' "HTTP" followed by CRLF is taken as a 0.9 signature with
                                        ' no version digits, so parsing goes straight to headers.
                                        RequestInfo.CurrentState = RequestStateEnum.HeaderName
                                    End If
                                End If
                                MoreLines = True
                            Else
                                ' This isn't HTTP, die now
                                Close()
                                RaiseEvent DoGetRequestFailedCallBack(Me, FailureReasonEnum.Protocol, "HTTP signature not found in response")
                                Exit Sub
                            End If
                        End If
                    ' The version runs to LF, needs CR before it, and is trimmed. After the target
                    ' in "GET /a HTTP/1.1" this stores "HTTP/1.1". A bare LF, or an LF as the
                    ' first byte, fails.
                    Case RequestStateEnum.HTTPVersion
                        ' Checking for HTTP version
                        If TheSequentialBufferCount > 0 Then
                            For RequestInfo.BufferReadPos = RequestInfo.BufferReadPos To RequestInfo.BufferWritePos - 1
                                TheByte = RequestInfo.Buffer(RequestInfo.BufferReadPos)
                                If TheByte <> 10 Then
                                    ' Not a newline
                                    RequestInfo.OutBuffer(RequestInfo.OutBufferWritePos) = TheByte
                                    RequestInfo.OutBufferWritePos += 1
                                    If RequestInfo.OutBuffer.Length = RequestInfo.OutBufferWritePos Then
                                        ReDim Preserve RequestInfo.OutBuffer((RequestInfo.OutBuffer.Length * 2) - 1)
                                    End If
                                Else
                                    ' A nonzero write position counts as True, so an empty token
                                    ' goes straight to the failure below.
                                    If RequestInfo.OutBufferWritePos Then
                                        If RequestInfo.OutBuffer(RequestInfo.OutBufferWritePos - 1) = 13 Then
                                            ' A newline, We have the HTTP Version
                                            Request.HTTPVersion = Encoding.ASCII.GetString(RequestInfo.OutBuffer, 0, RequestInfo.OutBufferWritePos).Trim
                                            MoreLines = True
                                            RequestInfo.OutBufferWritePos = 0
                                            RequestInfo.CurrentState = RequestStateEnum.HeaderName
                                            RequestInfo.BufferReadPos += 1
                                            Exit For
                                        End If
                                    End If
                                    ' something is wrong we don't have the version, die now
                                    Close()
                                    RaiseEvent DoGetRequestFailedCallBack(Me, FailureReasonEnum.Protocol, "Failed parsing HTTP version")
                                    Exit Sub
                                End If
                            Next
                        Else
                            MoreLines = False
                        End If
                    ' The method token is at most seven bytes. A space, or the eighth byte, ends
                    ' it without being stored, and the += 1 skips that byte. "OPTIONS *" splits at
                    ' the space, while "PROPFIND" yields "PROPFIN", which is rejected. Only the
                    ' listed methods are accepted, compared case-sensitively.
                    Case RequestStateEnum.Method
                        ' Checking for Method
                        If TheSequentialBufferCount > 0 Then
                            For RequestInfo.BufferReadPos = RequestInfo.BufferReadPos To RequestInfo.BufferWritePos - 1
                                TheByte = RequestInfo.Buffer(RequestInfo.BufferReadPos)
                                If TheByte <> 32 And RequestInfo.OutBufferWritePos < 7 Then
                                    ' Not a space or too long (no extension methods over 7 chars, righto?)
                                    RequestInfo.OutBuffer(RequestInfo.OutBufferWritePos) = TheByte
                                    RequestInfo.OutBufferWritePos += 1
                                    If RequestInfo.OutBuffer.Length = RequestInfo.OutBufferWritePos Then
                                        ReDim Preserve RequestInfo.OutBuffer((RequestInfo.OutBuffer.Length * 2) - 1)
                                    End If
                                Else
                                    Request.Method = Encoding.ASCII.GetString(RequestInfo.OutBuffer, 0, RequestInfo.OutBufferWritePos)
                                    ' PUSH and GIV branch to their own one-line states; every
                                    ' other accepted method expects a request target next.
                                    If Request.Method = "PUSH" OrElse Request.Method = "GIV" OrElse Request.Method = "OPTIONS" OrElse Request.Method = "GET" OrElse Request.Method = "HEAD" OrElse Request.Method = "POST" OrElse Request.Method = "PUT" OrElse Request.Method = "DELETE" OrElse Request.Method = "TRACE" OrElse Request.Method = "CONNECT" Then
                                        ' We have a space a Method, it better be right
                                        MoreLines = True
                                        RequestInfo.OutBufferWritePos = 0
                                        If Request.Method = "PUSH" Then
                                            RequestInfo.CurrentState = RequestStateEnum.PushGUID
                                        ElseIf Request.Method = "GIV" Then
                                            RequestInfo.CurrentState = RequestStateEnum.GivGUID
                                        Else
                                            RequestInfo.CurrentState = RequestStateEnum.TheURI
                                        End If
                                        RequestInfo.BufferReadPos += 1
                                        Exit For
                                    Else
                                        ' got a method we didn't understand, die now
                                        Close()
                                        RaiseEvent DoGetRequestFailedCallBack(Me, FailureReasonEnum.Protocol, "Failed parsing HTTP method")
                                        Exit Sub
                                    End If
                                End If
                            Next
                        Else
                            MoreLines = False
                        End If
                    ' The first byte sets the target kind: "/" means an absolute path, "*" means
                    ' no resource, and anything else means a full URI. At the space, a path is
                    ' resolved against a fixed local-host base, so "/a?b=1" yields a URI whose
                    ' PathAndQuery is "/a?b=1". A full URI is parsed as it stands, and a "*"
                    ' target leaves MyURI unset.
                    Case RequestStateEnum.TheURI
                        ' Checking for URI
                        If TheSequentialBufferCount > 0 Then
                            For RequestInfo.BufferReadPos = RequestInfo.BufferReadPos To RequestInfo.BufferWritePos - 1
                                TheByte = RequestInfo.Buffer(RequestInfo.BufferReadPos)
                                If TheByte <> 32 Then
                                    ' Not a space
                                    RequestInfo.OutBuffer(RequestInfo.OutBufferWritePos) = TheByte
                                    If RequestInfo.OutBufferWritePos = 0 Then
                                        ' First character, see what kind of URI we have
                                        If TheByte = 47 Then
                                            ' "/" Absolute path
                                            RequestInfo.URIType = URITypes.AbsolutePath
                                        ElseIf TheByte = 42 Then
                                            RequestInfo.URIType = URITypes.None
                                        Else
                                            ' Must be an Absolute URI, send a GET on a non-gnutella client and you will see
                                            RequestInfo.URIType = URITypes.AbsoluteURI
                                        End If
                                    End If
                                    RequestInfo.OutBufferWritePos += 1
                                    If RequestInfo.OutBuffer.Length = RequestInfo.OutBufferWritePos Then
                                        ReDim Preserve RequestInfo.OutBuffer((RequestInfo.OutBuffer.Length * 2) - 1)
                                    End If
                                Else
                                    ' A space, We have the URI
                                    Select Case RequestInfo.URIType
                                        Case URITypes.AbsolutePath
                                            Try
                                                Request.MyURI = New Uri(New Uri("http://localhost"), Encoding.ASCII.GetString(RequestInfo.OutBuffer, 0, RequestInfo.OutBufferWritePos))
                                            Catch ex As Exception
                                                Close()
                                                RaiseEvent DoGetRequestFailedCallBack(Me, FailureReasonEnum.Protocol, "Failed parsing HTTP URI")
                                                Exit Sub
                                            End Try
                                        Case URITypes.AbsoluteURI
                                            Try
                                                Request.MyURI = New Uri(Encoding.ASCII.GetString(RequestInfo.OutBuffer, 0, RequestInfo.OutBufferWritePos))
                                            Catch ex As Exception
                                                Close()
                                                RaiseEvent DoGetRequestFailedCallBack(Me, FailureReasonEnum.Protocol, "Failed parsing HTTP URI")
                                                Exit Sub
                                            End Try
                                        ' Reached only when the space comes before any target
                                        ' byte, because the first target byte always sets a kind.
                                        Case URITypes.Unrecognized
                                            Close()
                                            RaiseEvent DoGetRequestFailedCallBack(Me, FailureReasonEnum.Protocol, "Failed parsing HTTP URI")
                                            Exit Sub
                                    End Select
                                    MoreLines = True
                                    RequestInfo.OutBufferWritePos = 0
                                    ' Uri construction errors are caught above and reported as
                                    ' Protocol. Otherwise the version token follows the space
                                    ' after the target.
                                    RequestInfo.CurrentState = RequestStateEnum.HTTPVersion
                                    RequestInfo.BufferReadPos += 1
                                    Exit For
                                End If
                            Next
                        Else
                            MoreLines = False
                        End If
                    ' The PUSH line stores everything after the method's space up to CRLF: "PUSH
                    ' guid:ABC" plus CRLF stores "guid:ABC". Parsing stops there with no headers
                    ' read, and BufferReadPos moves past the LF.
                    Case HTTP.HTTPSocket.RequestStateEnum.PushGUID
                        ' Checking for Push GUID
                        If TheSequentialBufferCount > 0 Then
                            For RequestInfo.BufferReadPos = RequestInfo.BufferReadPos To RequestInfo.BufferWritePos - 1
                                TheByte = RequestInfo.Buffer(RequestInfo.BufferReadPos)
                                If TheByte <> 10 Then
                                    ' Not a newline
                                    RequestInfo.OutBuffer(RequestInfo.OutBufferWritePos) = TheByte
                                    RequestInfo.OutBufferWritePos += 1
                                    If RequestInfo.OutBuffer.Length = RequestInfo.OutBufferWritePos Then
                                        ReDim Preserve RequestInfo.OutBuffer((RequestInfo.OutBuffer.Length * 2) - 1)
                                    End If
                                Else
                                    If RequestInfo.OutBufferWritePos Then
                                        If RequestInfo.OutBuffer(RequestInfo.OutBufferWritePos - 1) = 13 Then
                                            ' A newline, We have the PushGuid
                                            Request.PushGUID = Encoding.ASCII.GetString(RequestInfo.OutBuffer, 0, RequestInfo.OutBufferWritePos - 1)
                                            MoreLines = False
                                            TheBufferOK = False
                                            RequestInfo.BufferReadPos += 1
                                            Exit For
                                        End If
                                    End If
                                    ' Something is wrong we don't have crlf
                                    Close()
                                    RaiseEvent DoGetRequestFailedCallBack(Me, FailureReasonEnum.Protocol, "Failed parsing Gnutella/G2 request")
                                    Exit Sub
                                End If
                            Next
                        Else
                            MoreLines = False
                        End If
                    ' For GIV the first byte is always stored. After that, an LF ends the token
                    ' and a trailing CR is trimmed, so "GIV xyz" ending in CRLF or in a bare LF
                    ' both store "xyz". As with PUSH, the request ends after this one line.
                    Case HTTP.HTTPSocket.RequestStateEnum.GivGUID
                        ' Checking for Giv Guid
                        If TheSequentialBufferCount > 0 Then
                            For RequestInfo.BufferReadPos = RequestInfo.BufferReadPos To RequestInfo.BufferWritePos - 1
                                TheByte = RequestInfo.Buffer(RequestInfo.BufferReadPos)
                                If RequestInfo.OutBufferWritePos = 0 OrElse TheByte <> 10 And RequestInfo.OutBuffer(RequestInfo.OutBufferWritePos - 1) <> 10 Then
                                    ' Not a newline (LF only acceptable)
                                    RequestInfo.OutBuffer(RequestInfo.OutBufferWritePos) = TheByte
                                    RequestInfo.OutBufferWritePos += 1
                                    If RequestInfo.OutBuffer.Length = RequestInfo.OutBufferWritePos Then
                                        ReDim Preserve RequestInfo.OutBuffer((RequestInfo.OutBuffer.Length * 2) - 1)
                                    End If
                                Else
                                    If RequestInfo.OutBufferWritePos Then
                                        ' A newline, We have the GivGuid (less a CR before it)
                                        Request.GivGUID = Encoding.ASCII.GetString(RequestInfo.OutBuffer, 0, RequestInfo.OutBufferWritePos).TrimEnd(ChrW(13))
                                        MoreLines = False
                                        TheBufferOK = False
                                        RequestInfo.BufferReadPos += 1
                                        Exit For
                                    Else
                                        ' Something is wrong we don't have crlf
                                        Close()
                                        RaiseEvent DoGetRequestFailedCallBack(Me, FailureReasonEnum.Protocol, "Failed parsing Gnutella/G2 request")
                                        Exit Sub
                                    End If
                                End If
                            Next
                        Else
                            MoreLines = False
                        End If
                    ' Same name and blank-line rules as the HeaderName state in ReadResponse.
                    Case RequestStateEnum.HeaderName
                        ' Reading a Header Name
                        If TheSequentialBufferCount > 0 Then
                            For RequestInfo.BufferReadPos = RequestInfo.BufferReadPos To RequestInfo.BufferWritePos - 1
                                TheByte = RequestInfo.Buffer(RequestInfo.BufferReadPos)
                                If TheByte <> 58 And TheByte <> 10 Then
                                    ' Not a colon or newline
                                    RequestInfo.OutBuffer(RequestInfo.OutBufferWritePos) = TheByte
                                    RequestInfo.OutBufferWritePos += 1
                                    If RequestInfo.OutBuffer.Length = RequestInfo.OutBufferWritePos Then
                                        ReDim Preserve RequestInfo.OutBuffer((RequestInfo.OutBuffer.Length * 2) - 1)
                                    End If
                                Else
                                    ' We've reached a colon or newline
                                    If TheByte = 58 Then
                                        ' a colon, we now have the name
                                        RequestInfo.TheName = Encoding.ASCII.GetString(RequestInfo.OutBuffer, 0, RequestInfo.OutBufferWritePos)
                                        MoreLines = True
                                        RequestInfo.OutBufferWritePos = 0
                                        RequestInfo.BufferReadPos += 1
                                        RequestInfo.CurrentState = RequestStateEnum.HeaderValue
                                        Exit For
                                    Else
                                        ' We've reached the end of the request
                                        ' note the ending newline is already read
                                        If RequestInfo.OutBufferWritePos = 1 AndAlso RequestInfo.OutBuffer(0) = 13 Then
                                            MoreLines = False
                                            TheBufferOK = False
                                            RequestInfo.BufferReadPos += 1
                                            Exit For
                                        Else
                                            ' Error: Anything else is bad, die now
                                            Close()
                                            RaiseEvent DoGetRequestFailedCallBack(Me, FailureReasonEnum.Protocol, "Failed parsing HTTP request")
                                            Exit Sub
                                        End If
                                    End If
                                End If
                            Next
                        Else
                            MoreLines = False
                        End If
                    ' Same value rules as in ReadResponse: the value must end in CR, which is
                    ' dropped, and Add combines the values of a repeated header name.
                    Case RequestStateEnum.HeaderValue
                        ' Reading a Header Value
                        If TheSequentialBufferCount > 0 Then
                            For RequestInfo.BufferReadPos = RequestInfo.BufferReadPos To RequestInfo.BufferWritePos - 1
                                TheByte = RequestInfo.Buffer(RequestInfo.BufferReadPos)
                                If TheByte <> 10 Then
                                    ' Not a newline
                                    RequestInfo.OutBuffer(RequestInfo.OutBufferWritePos) = TheByte
                                    RequestInfo.OutBufferWritePos += 1
                                    If RequestInfo.OutBuffer.Length = RequestInfo.OutBufferWritePos Then
                                        ReDim Preserve RequestInfo.OutBuffer((RequestInfo.OutBuffer.Length * 2) - 1)
                                    End If
                                Else
                                    If RequestInfo.OutBufferWritePos = 0 OrElse RequestInfo.OutBuffer(RequestInfo.OutBufferWritePos - 1) <> 13 Then
                                        ' Not a CRLF, die now
                                        Close()
                                        RaiseEvent DoGetRequestFailedCallBack(Me, FailureReasonEnum.Protocol, "Failed parsing HTTP request")
                                        Exit Sub
                                    End If
                                    Try
                                        Request.Headers.Add(RequestInfo.TheName, Encoding.ASCII.GetString(RequestInfo.OutBuffer, 0, RequestInfo.OutBufferWritePos - 1))
                                    Catch ex As Exception
                                        Close()
                                        RaiseEvent DoGetRequestFailedCallBack(Me, FailureReasonEnum.Protocol, "Failed parsing HTTP request")
                                        Exit Sub
                                    End Try
                                    MoreLines = True
                                    RequestInfo.OutBufferWritePos = 0
                                    RequestInfo.BufferReadPos += 1
                                    RequestInfo.CurrentState = RequestStateEnum.HeaderName
                                    Exit For
                                End If
                            Next
                        Else
                            MoreLines = False
                        End If
                End Select
            Loop While MoreLines

            ' End of reading through the buffer
        Loop While TheBufferOK

        ' Now the Request stream is consumed, and the headers out, examine some stuff
        If Request.Headers("Connection") = "Keep-Alive" Then
            ' Only an exact "Keep-Alive" value sets KeepAlive; otherwise it stays False from the
            ' fresh RequestStruct.
            Request.KeepAlive = True
        End If

        ' Initialize the Request Stream
        ReDim TheBodyBytes(RequestInfo.BufferWritePos - RequestInfo.BufferReadPos - 1)

        ' We're in the body, anything in the body is also requested data, put it in a body buffer
        Array.Copy(RequestInfo.Buffer, RequestInfo.BufferReadPos, TheBodyBytes, 0, RequestInfo.BufferWritePos - RequestInfo.BufferReadPos)
        ' Bytes left after the header block, or after a PUSH or GIV line, become the stream's
        ' initial data. If the first 100 bytes of a POST body arrived with the headers, those 100
        ' bytes seed HTTPStream.
        Request.RequestStream = New HTTPStream(MySocket, TheBodyBytes)
        RequestInfo.Buffer = Nothing
        RequestInfo.OutBuffer = Nothing
        ' Raised on the receive callback's thread after the parse buffers are released.
        RaiseEvent DoGetRequestSucceededCallBack(Me)
    End Sub

    ''' <summary>
    ''' Copies the given structure into Response, then follows the parameterless overload. Headers
    ''' is a shared object, not a copy, so defaults added by SendResponse also appear in the
    ''' caller's header collection.
    ''' </summary>
    Public Sub DoSendResponse(ByVal TheResponse As ResponseStruct)
        ' Send a response
        If IsClosed Then Throw New Sockets.SocketException()
        Response = TheResponse
        DoSendResponse()
    End Sub

    ''' <summary>
    ''' Sends the current Response's status line and headers on a connected socket. No body is sent
    ''' here; after success, Response.ResponseStream wraps the socket for what follows.
    ''' </summary>
    Public Sub DoSendResponse()
        If IsClosed Then Throw New Sockets.SocketException
        Dim dsrConnected As Boolean
        Try
            dsrConnected = MySocket.Connected
        Catch ex As Exception
            Close()
            RaiseEvent DoSendResponseFailedCallBack(Me, FailureReasonEnum.Internal, "Error determining connected state")
            Exit Sub
        End Try
        If Not dsrConnected Then
            Close()
            RaiseEvent DoSendResponseFailedCallBack(Me, FailureReasonEnum.Internal, "Socket not connected")
        Else
            ' Refreshes Host from the live connection before sending.
            HostProp = CType(MySocket.RemoteEndPoint, IPEndPoint)
            SendResponse()
        End If
    End Sub

    ''' <summary>
    ''' Fills in missing defaults: version "1.1", Connection from KeepAlive, Server, and
    ''' Accept-Ranges "bytes". It then writes the status line and headers with BeginSend, and
    ''' SendResponseCallback completes the send.
    ''' </summary>
    Private Sub SendResponse()
        ' Given the socket is set up a response
        ' Fix up the response a little to make sure that it will read on the other side

        If Response.HTTPVersion = "" Then
            Response.HTTPVersion = "1.1"
        End If
        If Response.Headers("Connection") = "" Then
            If Response.KeepAlive Then
                Response.Headers("Connection") = "Keep-Alive"
            Else
                Response.Headers("Connection") = "Close"
            End If
        End If
        If Response.Headers("Server") = "" Then
            Response.Headers("Server") = PG2UserAgent
        End If
        If Response.Headers("Accept-Ranges") = "" Then
            ' Accept-Ranges is sent as "bytes" unless the caller has set another value.
            Response.Headers("Accept-Ranges") = "bytes"
        End If

        ' Assume it is a simple response and Create the header
        ' Send the response out
        Dim TheBytesToSend() As Byte
        Dim ResponseText As New StringBuilder(100)
        Dim IA As IAsyncResult

        ' For version "0.9" the status line has no HTTP prefix; for any other value it always says
        ' HTTP/1.1, so HTTPVersion only chooses between these two forms. VB's & turns the status
        ' enum into its number, so status 404 with text "Not Found" gives "HTTP/1.1 404 Not
        ' Found".
        If Response.HTTPVersion = "0.9" Then
            ResponseText.Append(Response.StatusCode & " " & Response.StatusText & ControlChars.CrLf)
        Else
            ResponseText.Append("HTTP/1.1 " & Response.StatusCode & " " & Response.StatusText & ControlChars.CrLf)
        End If
        ' Headers.ToString ends with the blank line that closes the header block.
        ResponseText.Append(Response.Headers.ToString)
        TheBytesToSend = Encoding.ASCII.GetBytes(ResponseText.ToString)
        ' Sending Response
        Try
            ' Returns at once; the completion and the success or failure event come from
            ' SendResponseCallback on a thread-pool thread.
            IA = MySocket.BeginSend(TheBytesToSend, 0, TheBytesToSend.Length, SocketFlags.None, AddressOf SendResponseCallback, Nothing)
        Catch ex As Exception
            Close()
            RaiseEvent DoSendResponseFailedCallBack(Me, FailureReasonEnum.Transmit, "Failed attempting to send response")
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' EndSend rethrows any send error, which is reported as Transmit. On success, the response
    ''' stream is an HTTPStream over the socket with no seed bytes, since nothing was read ahead on
    ''' this side.
    ''' </summary>
    Private Sub SendResponseCallback(ByVal ia As IAsyncResult)
        Try
            ' Make sure everything went well
            MySocket.EndSend(ia)
        Catch ex As Exception
            Close()
            RaiseEvent DoSendResponseFailedCallBack(Me, FailureReasonEnum.Transmit, "Error sending response")
            Exit Sub
        End Try

        ' Set up the response stream
        Response.ResponseStream = New HTTPStream(MySocket, Nothing)
        RaiseEvent DoSendResponseSucceededCallBack(Me)
    End Sub
    ''' <summary>
    ''' Reads the socket's remote endpoint on every call, unlike Host, which returns the stored
    ''' value. It throws once the socket has been closed.
    ''' </summary>
    Public Function RemoteIPEndPoint() As IPEndPoint
        Return CType(MySocket.RemoteEndPoint, IPEndPoint)
    End Function

    ' Most common issused shortcuts to protect us from debug write in release
    <Diagnostics.Conditional("DebugHTTPSocket")> _
    Private Sub DebugWrite(ByVal Text As String)
        ' The Conditional attribute removes calls to this method unless the DebugHTTPSocket symbol
        ' is defined for the calling code. The hash code tags each line with the instance that
        ' wrote it.
        DebugService.Write("HTTPSocket." & Me.GetHashCode.ToString, Text, False)
    End Sub

    ''' <summary>
    ''' Calls are compiled in only when DebugHTTPSocketSpeed is defined. ar is read just before
    ''' writing and at just after, so each line shows the counter ticks between the end of the
    ''' previous speed line and this one.
    ''' </summary>
    <Diagnostics.Conditional("DebugHTTPSocketSpeed")> _
    Private Sub DebugWriteSpeed(ByVal Text As String)
        QueryPerformanceCounter(ar)
        DebugService.Write("HTTPSocket." & Me.GetHashCode.ToString & ".SPEED", "(" & (ar - at) & ") " & ControlChars.Tab & ControlChars.Tab & Text, True)
        QueryPerformanceCounter(at)
    End Sub
#End Region
End Class
End Namespace
