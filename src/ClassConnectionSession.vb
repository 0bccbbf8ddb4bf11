' Runs one outgoing G2 hub connection as a state machine that an outside caller steps by calling
' the method named after the current OperatingState. BeginConnect starts an asynchronous TCP
' connect. CheckConnectedSendHandshake waits for it and sends the connect headers. Get2ndHandshake
' collects and judges the hub's reply, and Send3rdHandshakeAndConnect sends the final
' acknowledgement, records the hub and prepares the receive buffer. From then on, ProcessPackets
' pulls bytes into RcvBytes, cuts them into packets and hands them to the packet processor, while
' SendPacket writes outgoing packets. Every step runs under the SyncPublic lock, and any failure
' goes through ExitSession, which marks the session Disconnected.
Imports System.Threading
Imports System.Net

Public Class ClassConnectionSession

    ''' <summary>
    ''' Raised after the connection status, client name or local IP changes, so that listeners can
    ''' refresh what they show for this session.
    ''' </summary>
    Public Event UpdateInfo(ByVal TheConSes As ClassConnectionSession)

    ''' <summary>
    ''' Header values from the hub's handshake reply, filled by ParseNegotiationResponse; headers
    ''' the hub did not send stay Nothing, which LCase and the comparisons below treat as an empty
    ''' string.
    ''' </summary>
    Private Structure NegotiateStruct
        Dim ResponseCode As Integer
        Dim Listen_IP As String
        Dim Remote_IP As String
        Dim User_Agent As String
        Dim Content_Type As String
        Dim Accept As String
        Dim X_Ultrapeer As String
        Dim X_Ultrapeer_Needed As String
        Dim X_TryUltrapeers As String
        Dim Accept_Encoding As String
        Dim Content_Encoding As String
    End Structure

    ''' <summary>
    ''' Each step method sets the next state when it succeeds; ExitSession sets Disconnected from
    ''' any state.
    ''' </summary>
    Public Enum OperatingStates
        Disconnected = -1
        None = 0
        BeginConnect = 1
        CheckConnectedSendHandshake = 2
        Get2ndHandshake = 3
        Send3rdHandshakeAndConnect = 4
        Connected = 5
    End Enum

    ''' <summary>
    ''' RcvBytes is allocated to exactly this many bytes, so it bounds both a single read and the
    ''' largest packet that can sit in the buffer unparsed.
    ''' </summary>
    Private Const LocalBufferSize As Integer = 10248
    Private Const MaxPacketProcessing As Integer = 1000 'TIMEOUT OF 1000 ms
    Private Const PacketDropThreshold As Integer = 12000 'SIZE OF BUFFER ABOVE WHICH WE START DROPPING STARTING WITH SMALLERS PACKETS FIRST
    Private Const NeverTimeoutOnPacketDropThreshold As Integer = 24000 'WE DONT DESTROY THE3 SOCKET BEFORE OUR BUFFER SIZE IS 24 KB

    Class ClassQHTInfo
        Public QHTsent As Boolean
    End Class

    Public pConSessionRef As ClassG2ConnectionService.ClassConnectionSessionInfo
    Public pQHTInfo As ClassQHTInfo = New ClassQHTInfo
    Public OperatingState As OperatingStates

    ''' <summary>
    ''' pConnectionFailure and pSocketConnected are set by ConnectCallback on the connect-completion
    ''' thread and read by CheckConnectedSendHandshake, both under SyncPublic.
    ''' </summary>
    Private pConnectionFailure As Boolean
    Private pSocketConnected As Boolean

    Public pHost As IPEndPoint
    Public RazaCompat As Boolean
    Public SearchesSent As ClassSearchQueue = New ClassSearchQueue
    Public SearchesQAd As ClassSearchQueue = New ClassSearchQueue

    Private MyOrigin As ClassHubCacheEntree.ClassHubCacheOrigin

    Private pLocalHost As IPEndPoint
    Private MySocket As Net.Sockets.Socket

    Public QuitFlag As Boolean

    Private ConnectStart As DateTime
    Private PacketParser As ClassPacketParser
    ''' <summary>
    ''' The unparsed bytes are RcvBytes(ReadPosition) up to WritePosition; parsing advances
    ''' ReadPosition and receiving advances WritePosition, with ReadPosition never passing
    ''' WritePosition.
    ''' </summary>
    Private RcvBytes() As Byte
    Private WritePosition As Integer
    Private ReadPosition As Integer
    ''' <summary>
    ''' True when the last ProcessPackets call stopped on its time limit with a packet just
    ''' consumed; the next call then parses what is already buffered before it reads from the socket
    ''' again.
    ''' </summary>
    Private DidProcessPacket As Boolean

    ''' <summary>
    ''' A header whose packet body has not fully arrived is kept here between loop passes and calls,
    ''' so it is not parsed again.
    ''' </summary>
    Private PacketHeader As ClassPacketHeader


    ''' <summary>
    ''' Posts the text to the UI thread's message queue and then wakes that thread, so the console
    ''' is never touched from this thread.
    ''' </summary>
    Private Sub MessageConsole(ByVal Message As String, ByVal MessageColor As System.Drawing.Color)
        Dim TheFMConsolePayload As New ClassFMConsolePayload
        TheFMConsolePayload.Message = Message
        TheFMConsolePayload.MessageType = GUIHelpers.ClassConsoleHelper.EnumSections.NetworkConnections
        TheFMConsolePayload.MessageColor = MessageColor
        MessageService.AddUIMessage(FormMain.FormInstance, ClassThreadMessageHandler.tMsgUI.AddToConsole, TheFMConsolePayload)
        FormMain.resetUIThread()
    End Sub

    ''' <summary>
    ''' EndConnect throws when the connect failed, and that exception is turned into
    ''' pConnectionFailure; exactly one of the two flags ends up set.
    ''' </summary>
    Private Sub ConnectCallback(ByVal AsyncResult As IAsyncResult)
        Dim TheSocket As Net.Sockets.Socket = AsyncResult.AsyncState

        SyncLock SyncPublic
            Try
                TheSocket.EndConnect(AsyncResult)
                pSocketConnected = True
            Catch ex As Exception
                pConnectionFailure = True
            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Spins until MessageService has registered this session, then starts the connect; without a
    ''' host it ends the session at once.
    ''' </summary>
    Public Sub BeginConnect()
        Do
        Loop Until MessageService.isRegistered(Me)

        SyncLock SyncPublic
            OperatingState = OperatingStates.BeginConnect
            pConSessionRef.ConnectionStatus = "Connecting"
            RaiseEvent UpdateInfo(Me)

            If pHost Is Nothing Then
                ExitSession()
                Exit Sub
            End If

            ' Used only for the Listen-IP header: the first address resolved for the machine's
            ' host name, paired with port 6346.
            pLocalHost = New IPEndPoint(System.Net.Dns.Resolve(Net.Dns.GetHostName).AddressList(0), 6346)

            'CONNECT
            MySocket = New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.IP)
            ' The socket travels as AsyncState so that the callback can call EndConnect on it.
            MySocket.BeginConnect(pHost, AddressOf ConnectCallback, MySocket)

            ' Start of the 15-second connect limit checked in CheckConnectedSendHandshake.
            ConnectStart = Now()
            OperatingState = OperatingStates.CheckConnectedSendHandshake
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns False while the connect is still pending, so the caller polls again. It also returns
    ''' False, by default, once the headers are sent and the state has moved on. True means the
    ''' session was ended.
    ''' </summary>
    Public Function CheckConnectedSendHandshake() As Boolean

        SyncLock SyncPublic
            If pSocketConnected = False And pConnectionFailure = False Then
                Dim DateNow As DateTime
                Dim DateSpan As TimeSpan

                DateNow = Now()
                DateSpan = DateNow.Subtract(ConnectStart)

                ' A pending connect older than 15 seconds, for example at 16 seconds, falls
                ' through to the Connected check below, which drops the host.
                If DateSpan.TotalSeconds > 15 Or QuitFlag Then
                    'QUIT
                    'DROP HUB

                Else
                    Return False

                End If

            End If

            If MySocket.Connected = False Then
                MySocket.Close()
                ExitSession()
                RemoveFromHubCache(pHost)
                Return True

            End If

            pConSessionRef.ConnectionStatus = "Handshaking"
            RaiseEvent UpdateInfo(Me)

            'SEND 1ST HANDSHAKE
            Try
                ' Each header line goes out in its own Send, and the bare CRLF afterwards ends the
                ' header block.
                MySocket.Send(System.Text.Encoding.ASCII.GetBytes("GNUTELLA CONNECT/0.6" & vbCrLf))
                MySocket.Send(System.Text.Encoding.ASCII.GetBytes("Listen-IP: " & pLocalHost.Address.ToString & ":" & pLocalHost.Port.ToString & vbCrLf))
                ' Reports the hub's address and port as this socket sees them.
                MySocket.Send(System.Text.Encoding.ASCII.GetBytes("Remote-IP: " & CType(MySocket.RemoteEndPoint, System.Net.IPEndPoint).Address.ToString & ":" & CType(MySocket.RemoteEndPoint, System.Net.IPEndPoint).Port & vbCrLf))

                If RazaCompat Then
                    MySocket.Send(System.Text.Encoding.ASCII.GetBytes("User-Agent: " & PG2UserAgent & " (Shareaza Comp.)" & vbCrLf))
                Else
                    MySocket.Send(System.Text.Encoding.ASCII.GetBytes("User-Agent: " & PG2UserAgent & vbCrLf))
                End If

                MySocket.Send(System.Text.Encoding.ASCII.GetBytes("Accept: application/x-gnutella2" & vbCrLf))
                MySocket.Send(System.Text.Encoding.ASCII.GetBytes("X-Ultrapeer: False" & vbCrLf))

                MySocket.Send(System.Text.Encoding.ASCII.GetBytes(vbCrLf))

            Catch ex As Exception
                ExitSession()
                RemoveFromHubCache(pHost)
                Return True

            End Try

            OperatingState = OperatingStates.Get2ndHandshake

        End SyncLock
    End Function

    ''' <summary>
    ''' These Static locals survive between calls on this instance: pHandshakeBuffer holds an
    ''' incomplete trailing line, pResponse gathers the complete lines, and pStart marks the first
    ''' call, from which the 30-second limit runs.
    ''' </summary>
    Public Function Get2ndHandshake() As Boolean
        Static pHandshakeBuffer As String
        Dim pTimer As DateTime
        Dim pDone As Boolean
        Dim pString As String
        Dim FinalStruct As NegotiateStruct

        SyncLock SyncPublic
            If pHandshakeBuffer Is Nothing Then pHandshakeBuffer = ""

            Static pFirst As Boolean = False
            Static pResponse As String
            Static pStart As DateTime

            If Not pFirst Then
                pStart = Now()
                pFirst = True
            End If

            pString = ReadLineFromSocket(MySocket, pHandshakeBuffer)

            If pString <> "" Then
                pResponse += pString

                ' The reply is complete only once the blank line arrives. For example,
                ' "GNUTELLA/0.6 200 OK\r\n" followed later by "X-Ultrapeer: True\r\n\r\n"
                ' completes on the second chunk.
                If pResponse.EndsWith(vbCrLf & vbCrLf) Then pDone = True

            End If

            pTimer = Now()
            ' Checked even after a complete reply was read, so a reply finishing after 30 seconds
            ' still ends the session and removes the host.
            If pTimer.Subtract(pStart).TotalSeconds > 30 Or QuitFlag Then
                ExitSession()
                RemoveFromHubCache(pHost)
                Return True

            End If

            If Not pDone Then Return False

            Try
                ' Throws on a first line that is not GNUTELLA/0.6 or that has a missing or
                ' non-numeric code; such a host is dropped but left in the hub cache.
                FinalStruct = ParseNegotiationResponse(pResponse)

            Catch ex As Exception
                ExitSession()
                Return True

            End Try

            If FinalStruct.Remote_IP <> "" Then
                ' The hub's Remote-IP header is this node's address as the hub sees it.
                pConSessionRef.ConnectionMaintenance.LocalIP = FinalStruct.Remote_IP
                RaiseEvent UpdateInfo(Me)

            End If

            ' Peers offered by a hub that speaks G2 are harvested before the checks below, so they
            ' are kept even when this hub then answers 503 or is rejected.
            If FinalStruct.X_TryUltrapeers <> "" And LCase(FinalStruct.Content_Type) = "application/x-gnutella2" And LCase(FinalStruct.Accept) = "application/x-gnutella2" Then
                ProcessTryUltrapeers(FinalStruct.X_TryUltrapeers)
            End If

            If LCase(FinalStruct.Content_Type) <> "application/x-gnutella2" Or LCase(FinalStruct.Accept) <> "application/x-gnutella2" Then
                ' A hub that does not speak G2 also blocks the discovery service it came from,
                ' when its origin is Discovery.
                If MyOrigin.MyOrigin = ClassHubCacheEntree.ClassHubCacheOrigin.EnumHubCacheOrigin.Discovery Then DiscoveryService.BlockService(MyOrigin.FromWhatDiscovery)

                ExitSession()
                RemoveFromHubCache(pHost)
                Return True

            End If

            ' A busy hub is dropped for now but stays in the hub cache.
            If FinalStruct.ResponseCode = 503 Then
                ExitSession()
                Return True

            End If

            ' LCase of a missing header gives "", so a reply with no Content-Encoding passes; any
            ' encoding, a code other than 200 or a non-ultrapeer removes the host.
            If FinalStruct.ResponseCode <> 200 Or LCase(FinalStruct.X_Ultrapeer) <> "true" Or LCase(FinalStruct.Content_Encoding) <> "" Then
                ExitSession()
                RemoveFromHubCache(pHost)
                Return True

            End If

            pConSessionRef.ClientName = FinalStruct.User_Agent
            RaiseEvent UpdateInfo(Me)

            OperatingState = OperatingStates.Send3rdHandshakeAndConnect

        End SyncLock
    End Function

    ''' <summary>
    ''' Returns True only when sending the acknowledgement fails; on success it returns False by
    ''' default after the state moves to Connected.
    ''' </summary>
    Public Function Send3rdHandshakeAndConnect() As Boolean
        SyncLock SyncPublic

            'SEND 3RD HANDSHAKE
            Try
                MySocket.Send(System.Text.Encoding.ASCII.GetBytes("GNUTELLA/0.6 200 OK" & vbCrLf))
                MySocket.Send(System.Text.Encoding.ASCII.GetBytes("Content-Type: application/x-gnutella2" & vbCrLf))
                MySocket.Send(System.Text.Encoding.ASCII.GetBytes("X-Ultrapeer: False" & vbCrLf))

                MySocket.Send(System.Text.Encoding.ASCII.GetBytes(vbCrLf))

            Catch ex As Exception
                ExitSession()
                Return True

            End Try

            'SEND MESSAGES & SUCH
            MessageConsole("Connected: " & pHost.ToString, System.Drawing.Color.DarkGreen)

            pConSessionRef.ConnectionStatus = "Connected"
            RaiseEvent UpdateInfo(Me)

            Dim pHubCacheEntree As ClassHubCacheEntree

            ' The hub is either added or refreshed in the cache with origin Gnutella2; both go
            ' through the network core's message queue, which resetNetCore wakes.
            pHubCacheEntree = NetworkCore.HubCacheService.GetHubAtIPAddress(pHost.Address)

            If pHubCacheEntree Is Nothing Then
                pHubCacheEntree = New ClassHubCacheEntree
                pHubCacheEntree.HostEndPoint = pHost
                pHubCacheEntree.LastSeen = DateAndTime.Now
                pHubCacheEntree.Origin.MyOrigin = ClassHubCacheEntree.ClassHubCacheOrigin.EnumHubCacheOrigin.Gnutella2
                MessageService.AddNetCoreMessage(NetworkCore, ClassThreadMessageHandler.tMsgNetCore.AddHubToCache, pHubCacheEntree)
                resetNetCore.Set()
            Else
                pHubCacheEntree.LastSeen = DateAndTime.Now
                pHubCacheEntree.Origin.MyOrigin = ClassHubCacheEntree.ClassHubCacheOrigin.EnumHubCacheOrigin.Gnutella2
                MessageService.AddNetCoreMessage(NetworkCore, ClassThreadMessageHandler.tMsgNetCore.UpdateHubCache, pHubCacheEntree)
                resetNetCore.Set()
            End If


            ' A new parser and an empty buffer, so ProcessPackets starts from a clean state.
            PacketParser = New ClassPacketParser
            ReDim RcvBytes(LocalBufferSize - 1)
            ReadPosition = 0
            WritePosition = 0
            DidProcessPacket = False

            OperatingState = OperatingStates.Connected

        End SyncLock
    End Function

    ''' <summary>
    ''' Reads from the socket at most once per call, then parses for up to MaxPacketProcessing ms.
    ''' False means more data is waiting or time ran out, so the caller should call again soon; True
    ''' means the session is idle or has ended.
    ''' </summary>
    Public Function ProcessPackets() As Boolean
        SyncLock SyncPublic
            Dim AvailableData As Integer

            Try
                AvailableData = MySocket.Available
            Catch ex As Exception
                ExitSession()
                Return True

            End Try

            If Not DidProcessPacket And AvailableData <> 0 Then
                ' The buffer is full. If the unread bytes already start at 0, no packet can fit,
                ' so the session ends. Otherwise the unread bytes move to the front: ReadPosition
                ' 4000 and WritePosition 10248 become 0 and 6248.
                If WritePosition > UBound(RcvBytes) Then
                    If ReadPosition = 0 Then
                        ExitSession()
                        Return True

                    Else
                        Array.Copy(RcvBytes, ReadPosition, RcvBytes, 0, WritePosition - ReadPosition)
                        WritePosition -= ReadPosition
                        ReadPosition = 0

                    End If
                End If

                Dim ReadAmount As Integer = AvailableData
                ' Clamps the read to the free space: with WritePosition 9000 and 3000 bytes
                ' available, only 1248 are read.
                If ReadAmount + WritePosition > LocalBufferSize Then ReadAmount = LocalBufferSize - WritePosition

                Dim ReadBytes As Integer

                Try
                    ReadBytes = MySocket.Receive(RcvBytes, WritePosition, ReadAmount, Net.Sockets.SocketFlags.None)
                    WritePosition += ReadBytes

                Catch ex As Exception
                    ExitSession()
                    Return True

                End Try

            End If

            ' Nothing is buffered, so the flag is cleared and the next call reads from the socket.
            If WritePosition = ReadPosition Then
                DidProcessPacket = False
                Return True
            End If

            Dim StartDateTime As DateTime = Now()
            Dim TimeUp As Boolean

            Do
                DidProcessPacket = False

                If PacketHeader Is Nothing Then
                    ' Returns Nothing when the bytes do not yet make a full header, and the loop
                    ' then waits for more.
                    PacketHeader = PacketParser.ParsePacketHeader(RcvBytes, ReadPosition, WritePosition, pHost.Address.ToString)

                    If PacketHeader Is Nothing Then Exit Do

                End If

                Try
                    AvailableData = MySocket.Available
                Catch ex As Exception
                    ExitSession()
                    Return True

                End Try

                If ShouldDropPacket(PacketHeader, AvailableData) Then
                    ' Bytes are skipped only once the whole packet is buffered; until then the
                    ' header is kept and the loop stops.
                    If ReadPosition + PacketHeader.Length > WritePosition Then Exit Do

                    DidProcessPacket = True
                    ReadPosition += PacketHeader.Length
                    PacketHeader = Nothing

                Else
                    Dim ThePacket As ClassPacket = Nothing

                    Try
                        ' Returns Nothing while the body is incomplete; PacketHeader stays set, so
                        ' the next call resumes from the body.
                        ThePacket = PacketParser.ParsePacket(RcvBytes, ReadPosition, WritePosition, PacketHeader, Nothing, pHost.Address.ToString)
                    Catch ex As Exception
                        ExitSession()
                        Return True

                    End Try

                    If ThePacket Is Nothing Then Exit Do

                    PacketHeader = Nothing
                    DidProcessPacket = True

                    'Sending a packet off to processing
                    Dim TheTCPPacket As New ClassTCPPacket

                    TheTCPPacket.ConnectionSession = Me
                    TheTCPPacket.Packet = ThePacket

                    ' Processing runs inline on this thread while SyncPublic is still held.
                    NetworkCore.PacketProcessor.ProcessTCPPacket(TheTCPPacket)

                End If

                Try
                    AvailableData = MySocket.Available
                Catch ex As Exception
                    ExitSession()
                    Return True

                End Try

                Dim DateNow As DateTime = Now()
                Dim DateSpan As TimeSpan = DateNow.Subtract(StartDateTime)

                ' TimeUp ends this loop after more than 1000 ms.
                ' With 24000 or more bytes waiting on the socket, the loop keeps going.
                If DateSpan.TotalMilliseconds > MaxPacketProcessing And AvailableData < NeverTimeoutOnPacketDropThreshold Then TimeUp = True
                ' Once the buffer is drained, the flag is cleared so that the next call reads from
                ' the socket again.
                If WritePosition = ReadPosition Then DidProcessPacket = False


            Loop Until TimeUp Or WritePosition = ReadPosition

            ' An empty buffer is rewound to the front, so the next read has the full
            ' LocalBufferSize and needs no compaction.
            If WritePosition = ReadPosition Then
                WritePosition = 0
                ReadPosition = 0
            End If

            Try
                AvailableData = MySocket.Available
            Catch ex As Exception
                ExitSession()
                Return True
            End Try

            If AvailableData > 0 Or TimeUp Then Return False

            Return True

        End SyncLock
    End Function

    ''' <summary>
    ''' PI, PO and LNI are never dropped. Any other packet is dropped when buffered plus waiting
    ''' bytes exceed PacketDropThreshold: 5000 buffered and 8000 waiting give 13000, so it is
    ''' dropped. Otherwise the function falls off its end and returns False.
    ''' </summary>
    Public Function ShouldDropPacket(ByVal PacketHeader As ClassPacketHeader, ByVal AvailableData As Integer) As Boolean
        If PacketHeader.TypeName = "PI" Then Return False
        If PacketHeader.TypeName = "PO" Then Return False
        If PacketHeader.TypeName = "LNI" Then Return False

        If WritePosition - ReadPosition + AvailableData > PacketDropThreshold Then Return True

    End Function

    Public Sub SendPacket(ByVal ThePacket As ClassPacket)
        ' The state is checked before the lock is taken, and again once it is held.
        If OperatingState <> OperatingStates.Connected Then Exit Sub

        SyncLock SyncPublic
            If OperatingState <> OperatingStates.Connected Then Exit Sub
            Dim TheBytes() As Byte
            Dim ThePacketMaker As ClassPacketMaker

            ' Only a SocketException ends the session; other exceptions, such as one from
            ' EncodePacket, reach the caller.
            Try
                ThePacketMaker = New ClassPacketMaker

                TheBytes = ThePacketMaker.EncodePacket(ThePacket)

                MySocket.Send(TheBytes)

                Dim TheFMConsolePayload As New ClassFMConsolePayload
                ' The console line has the form "TYPE > host[length]".
                TheFMConsolePayload.Message = ThePacket.PacketHeader.TypeName & " > " & pHost.ToString & "[" & ThePacket.PacketHeader.Length.ToString & "]"
                TheFMConsolePayload.MessageType = GUIHelpers.ClassConsoleHelper.EnumSections.TcpPackets
                TheFMConsolePayload.MessageColor = Drawing.Color.DarkRed

                MessageService.AddUIMessage(FormMain.FormInstance, ClassThreadMessageHandler.tMsgUI.AddToConsole, TheFMConsolePayload)
                FormMain.resetUIThread()

            Catch ex As Net.Sockets.SocketException
                ExitSession()

            End Try

        End SyncLock
    End Sub

    Public Sub Quit()

        SyncLock SyncPublic
            ExitSession()

        End SyncLock
    End Sub

    ''' <summary>
    ''' Reads at most 1024 waiting bytes, appends them to Buffer, and returns every complete
    ''' CRLF-ended line, CRLFs included, while leaving the rest in Buffer. Buffer "A\r\nB" returns
    ''' "A\r\n" and keeps "B". It returns "" when nothing is waiting or no line is complete.
    ''' </summary>
    Private Function ReadLineFromSocket(ByVal TheSocket As Net.Sockets.Socket, ByRef Buffer As String) As String
        Dim ReturnVal As String = ""

        Try
            If TheSocket.Available <> 0 Then
                Dim DataBuffer(1024) As Byte
                Dim ReadAmount As Integer
                Dim BytesRead As Integer
                Dim FoundCRLF As Integer

                ReadAmount = TheSocket.Available: If ReadAmount > 1024 Then ReadAmount = 1024
                BytesRead = TheSocket.Receive(DataBuffer, ReadAmount, Net.Sockets.SocketFlags.None)
                Buffer += System.Text.Encoding.ASCII.GetString(DataBuffer, 0, BytesRead)

                Dim Keepgoing As Boolean

                Do
                    Keepgoing = False

                    FoundCRLF = InStr(Buffer, vbCrLf)

                    If FoundCRLF <> 0 Then
                        ' InStr is 1-based and points at the CR, so FoundCRLF + 1 characters
                        ' include the LF.
                        ReturnVal += Mid(Buffer, 1, FoundCRLF + 1)
                        Buffer = Mid(Buffer, FoundCRLF + 2)
                        Keepgoing = True

                    End If

                Loop Until Not Keepgoing

            End If

        Catch ex As Exception
            ' The session ends, but the lines gathered so far are still returned.
            ExitSession()

        End Try

        Return ReturnVal

    End Function

    ''' <summary>
    ''' The first line must be "GNUTELLA/0.6 &lt;code&gt; ..."; each later line is split on ": ".
    ''' Names match case-sensitively, unknown or empty lines are ignored, a repeated header keeps
    ''' its last value, and a value that itself contains ": " keeps only its first piece.
    ''' </summary>
    Private Function ParseNegotiationResponse(ByVal ResponseBlock As String) As NegotiateStruct
        Dim ResponseLines() As String
        Dim ThisLine() As String
        Dim Payload As New NegotiateStruct
        Dim ii As Integer

        ResponseLines = Split(ResponseBlock, vbCrLf)

        ThisLine = Split(ResponseLines(0), " ")

        If ThisLine(0) <> "GNUTELLA/0.6" Then
            Throw New Exception("Wrong Protocol")

        End If

        Payload.ResponseCode = Integer.Parse(ThisLine(1))

        If UBound(ResponseLines) > 0 Then
            For ii = 1 To UBound(ResponseLines)
                ThisLine = Split(ResponseLines(ii), ": ")

                Select Case ThisLine(0)
                    Case "Listen-IP"
                        Payload.Listen_IP = ThisLine(1)

                    Case "Remote-IP"
                        Payload.Remote_IP = ThisLine(1)

                    Case "User-Agent"
                        Payload.User_Agent = ThisLine(1)

                    Case "Accept"
                        Payload.Accept = ThisLine(1)

                    Case "Content-Type"
                        Payload.Content_Type = ThisLine(1)

                    Case "X-Ultrapeer"
                        Payload.X_Ultrapeer = ThisLine(1)

                    Case "X-Ultrapeer-Needed"
                        Payload.X_Ultrapeer_Needed = ThisLine(1)

                    Case "X-Try-Ultrapeers"
                        Payload.X_TryUltrapeers = ThisLine(1)

                    Case "Accept-Encoding"
                        Payload.Accept_Encoding = ThisLine(1)

                    Case "Content-Encoding"
                        Payload.Content_Encoding = ThisLine(1)

                End Select
            Next
        End If

        Return Payload
    End Function

    Private Sub ProcessTryUltrapeers(ByVal UltraPeers As String)
        Dim MyPeers() As String
        Dim IPPiece() As String
        Dim ThePeerEntree As ClassHubCacheEntree
        Dim ThePeerIP As System.Net.IPAddress
        Dim ThePeerPort As Integer

        MyPeers = Split(UltraPeers, ",")
        Dim i As Integer
        For i = 0 To UBound(MyPeers)
            IPPiece = Split(MyPeers(i), " ")

            Dim ValidPeer As Boolean = False

            Try
                Dim HostPieces() As String = Split(Trim(IPPiece(0)), ":")

                If UBound(HostPieces) >= 1 Then
                    ThePeerIP = IPAddress.Parse(Trim(HostPieces(0)))
                    ThePeerPort = Int32.Parse(Trim(HostPieces(1)))
                    ' IPEndPoint.MinPort and MaxPort bound the port to 0 to 65535.
                    ValidPeer = (ThePeerPort >= IPEndPoint.MinPort And ThePeerPort <= IPEndPoint.MaxPort)
                End If

            Catch ex As Exception
                ValidPeer = False

            End Try

            If ValidPeer Then
                ThePeerEntree = NetworkCore.HubCacheService.GetHubAtIPAddress(ThePeerIP)

                If ThePeerEntree Is Nothing Then
                    ThePeerEntree = New ClassHubCacheEntree
                    ThePeerEntree.HostEndPoint = New IPEndPoint(ThePeerIP, ThePeerPort)
                End If

                ' Known hubs are updated in place and new ones created; both are marked as coming
                ' from a handshake and sent to the network core as AddHubToCache.
                ThePeerEntree.Origin.MyOrigin = ClassHubCacheEntree.ClassHubCacheOrigin.EnumHubCacheOrigin.Handshake
                ThePeerEntree.LastSeen = DateAndTime.Now
                MessageService.AddNetCoreMessage(NetworkCore, ClassThreadMessageHandler.tMsgNetCore.AddHubToCache, ThePeerEntree)
            End If

        Next

        ' One wake-up of the network core covers all the entries posted in the loop.
        resetNetCore.Set()

    End Sub

    ''' <summary>
    ''' May be called from code that already holds SyncPublic, because Monitor locks are re-entrant;
    ''' it also disposes MySearchPerformance.
    ''' </summary>
    Private Sub ExitSession()
        SyncLock SyncPublic
            OperatingState = OperatingStates.Disconnected
            If Not MySocket Is Nothing Then MySocket.Close()
            MySearchPerformance.Dispose()
        End SyncLock
    End Sub

    Private Sub RemoveFromHubCache(ByVal TheIPEndPoint As IPEndPoint)
        MessageService.AddNetCoreMessage(NetworkCore, ClassThreadMessageHandler.tMsgNetCore.RemoveFromHubCache, TheIPEndPoint)
        resetNetCore.Set()
    End Sub

    ''' <summary>
    ''' Built with this session; its DropHub event ends the session.
    ''' </summary>
    Public WithEvents MySearchPerformance As New G2Connection.SearchPerformance(Me)

    Public Sub New(ByVal HostEndPoint As IPEndPoint, ByVal TheOrigin As ClassHubCacheEntree.ClassHubCacheOrigin)
        pHost = HostEndPoint
        MyOrigin = TheOrigin
    End Sub

    Private Sub MySearchPerformance_DropHub() Handles MySearchPerformance.DropHub
        ExitSession()
    End Sub

    ''' <summary>
    ''' Every instance sets this to the same interned literal, so all sessions share one lock.
    ''' </summary>
    Private SyncPublic As String = "SyncClassConnectionSession"

    ''' <summary>
    ''' Calls to DebugWrite are compiled away unless the DebugConnectionSession symbol is defined.
    ''' </summary>
    <Conditional("DebugConnectionSession")> _
    Private Sub DebugWrite(ByVal Section As String, ByVal Text As String, Optional ByVal IsPerformance As Boolean = False)
        DebugService.Write(Section, Text, IsPerformance)
    End Sub

End Class
