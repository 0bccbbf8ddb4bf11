Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports DalbeBex

''' <summary>
''' A stand-in of stubs/ (Hub.exe, WebCache.exe, built beside the tests) run with mono for one
''' test; Dispose ends it.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Private ReadOnly Proc As Process
    Private ReadOnly Output As New Text.StringBuilder

    Public Sub New(ByVal Exe As String, ByVal Args As String)
        Dim Info As New ProcessStartInfo("mono", """" & IO.Path.Combine(Program.AppDir, Exe) & """ " & Args)
        Info.UseShellExecute = False
        Info.RedirectStandardOutput = True
        Info.RedirectStandardError = True
        Proc = Process.Start(Info)
        AddHandler Proc.OutputDataReceived, Sub(S, E)
                                                SyncLock Output
                                                    Output.AppendLine(E.Data)
                                                End SyncLock
                                            End Sub
        Proc.BeginOutputReadLine()
        ' Each prints its first line once it listens.
        Use.WaitFor(Function() Log.Contains(" on "), 30, Exe & " did not start")
    End Sub

    Public ReadOnly Property Log() As String
        Get
            SyncLock Output
                Return Output.ToString
            End SyncLock
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Proc.HasExited Then Proc.Kill()
        Proc.WaitForExit(5000)
    End Sub

End Class

''' <summary>
''' What the network tests do to the program as a user would: its lists, console, buttons and
''' message boxes, read and clicked on the form's thread.
''' </summary>
Public NotInheritable Class Use

    Public Shared Sub WaitFor(ByVal Condition As Func(Of Boolean), ByVal Seconds As Integer, ByVal What As String)
        Dim Until As DateTime = Now.AddSeconds(Seconds)
        Do Until Condition()
            If Now > Until Then Throw New TimeoutException(What)
            Thread.Sleep(100)
        Loop
    End Sub

    Public Shared Function EP(ByVal Text As String) As IPEndPoint
        Dim Parts() As String = Text.Split(":"c)
        Return New IPEndPoint(IPAddress.Parse(Parts(0)), Integer.Parse(Parts(1)))
    End Function

    ''' <summary>
    ''' Starts the program with nothing in its hub cache and, in place of Program.Start's
    ''' unreachable cache, the given web cache as its only discovery service.
    ''' </summary>
    Public Shared Function StartWith(ByVal CacheUrl As String) As FormMain
        IO.File.Delete(IO.Path.Combine(Program.AppDir, "ConHubs.pg2"))
        Dim Form As FormMain = Program.Start()
        DiscoveryService.AddService(CacheUrl)
        DiscoveryService.RemoveService("http://127.0.0.1:9/")
        Return Form
    End Function

    ''' <summary>
    ''' Clicks Connect (or Disconnect) on Network > Home when the connected state is not the one
    ''' wanted.
    ''' </summary>
    Public Shared Sub SetConnected(ByVal Form As FormMain, ByVal Wanted As Boolean)
        If G2ConnectionService.IsConnected <> Wanted Then Program.OnUI(Form, Sub() Form.ButtonConnect_Click(Form.ButtonConnect, EventArgs.Empty))
    End Sub

    Public Shared Function ConnectedTo(ByVal Hub As IPEndPoint) As ClassConnectionSession
        Return G2ConnectionService.GetConnectedSessions().Cast(Of ClassConnectionSession).FirstOrDefault(Function(S) S.pHost.Equals(Hub))
    End Function

    Private Shared Function Field(ByVal Target As Object, ByVal Name As String) As Object
        Return Target.GetType.GetField(Name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Target)
    End Function

    ''' <summary>
    ''' The rows a list shows: each row's cell texts, as its dispatcher builds them.
    ''' </summary>
    Public Shared Function Rows(ByVal Form As FormMain, ByVal List As Controls.AdvListView.AdvListView3) As List(Of String())
        Dim Result As New List(Of String())
        Program.OnUI(Form, Sub()
                               Dim Dispatcher As Controls.Dispatchers.Dispatcher = CType(Field(List, "MyDispatcher"), Controls.Dispatchers.Dispatcher)
                               Dim Count As Integer = CType(Field(List, "MyEntries"), Controls.AdvListView.Entries).TotalCount
                               For i As Integer = 0 To Count - 1
                                   Dim Row As Controls.AdvListView.Entry = CType(Dispatcher.GetItemAt(i), Controls.AdvListView.Entry)
                                   Result.Add(Row.Cells.Where(Function(C) C IsNot Nothing).Select(Function(C) C.TextCell.Text).ToArray())
                               Next
                           End Sub)
        Return Result
    End Function

    ''' <summary>
    ''' The messages the console shows in its current section.
    ''' </summary>
    Public Shared Function ConsoleLines(ByVal Form As FormMain) As List(Of String)
        Dim Result As New List(Of String)
        Program.OnUI(Form, Sub()
                               For Each Line As ClassTextList.TextEntree In CType(Field(Form.TextListConsole, "TextCol"), ArrayList)
                                   Result.Add(Line.Text)
                               Next
                           End Sub)
        Return Result
    End Function

    Public Shared Function Find(Of T As Control)(ByVal Parent As Control, ByVal Text As String) As T
        Return Parent.Controls.OfType(Of T).First(Function(C) Text Is Nothing OrElse C.Text = Text)
    End Function

    ''' <summary>
    ''' Go > Top > Area, as the menu does; then lets the area paint.
    ''' </summary>
    Public Shared Sub Show(ByVal Form As FormMain, ByVal Top As String, ByVal Area As String)
        Program.OnUI(Form, Sub()
                               Dim Go As New UIHelpers.Go.MenuArea("Go")
                               Go.Child = New UIHelpers.Go.MenuArea(Top)
                               Go.Child.Child = New UIHelpers.Go.MenuArea(Area)
                               Form.GoHelper.SwitchToArea(Go)
                           End Sub)
        Thread.Sleep(500)
        Program.OnUI(Form, Sub() Application.DoEvents())
    End Sub

    ''' <summary>
    ''' A tap on a control at X, Y: mouse down and up.
    ''' </summary>
    Public Shared Sub Tap(ByVal Form As FormMain, ByVal Target As Control, ByVal X As Integer, ByVal Y As Integer)
        Dim E As New MouseEventArgs(MouseButtons.Left, 1, X, Y, 0)
        Dim Flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Program.OnUI(Form, Sub()
                               GetType(Control).GetMethod("OnMouseDown", Flags).Invoke(Target, New Object() {E})
                               GetType(Control).GetMethod("OnMouseUp", Flags).Invoke(Target, New Object() {E})
                           End Sub)
    End Sub

    ''' <summary>
    ''' Clicks an owner-drawn button. A click that opens a modal box must not be waited for.
    ''' </summary>
    Public Shared Sub Click(ByVal Form As FormMain, ByVal Button As Control, Optional ByVal Wait As Boolean = True)
        Dim Action As MethodInvoker = Sub() GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Button, New Object() {EventArgs.Empty})
        If Wait Then Form.Invoke(Action) Else Form.BeginInvoke(Action)
    End Sub

    ''' <summary>
    ''' Waits for a message box, presses the named button and returns its text.
    ''' </summary>
    Public Shared Function Answer(ByVal Form As FormMain, ByVal ButtonText As String) As String
        Dim Text As String = Nothing
        WaitFor(Function()
                    Program.OnUI(Form, Sub()
                                           For Each Box As Form In Application.OpenForms.Cast(Of Form).ToList()
                                               If Box.GetType.Name <> "MessageBoxForm" Then Continue For
                                               Dim Buttons() As Button = CType(Field(Box, "buttons"), Button())
                                               Dim Pressed As Button = If(Buttons, New Button() {}).FirstOrDefault(Function(B) B IsNot Nothing AndAlso B.Text = ButtonText)
                                               If Pressed Is Nothing Then Exit Sub
                                               Text = CStr(Field(Box, "msgbox_text"))
                                               Pressed.PerformClick()
                                               Exit For
                                           Next
                                       End Sub)
                    Return Text IsNot Nothing
                End Function, 10, "no message box with " & ButtonText)
        ' The box's own message loop must have ended before the test goes on: a Quit run inside it
        ' would end that loop and not the program's.
        WaitFor(Function()
                    Dim Open As Boolean
                    Program.OnUI(Form, Sub() Open = Application.OpenForms.Cast(Of Form).Any(Function(F) F.GetType.Name = "MessageBoxForm"))
                    Return Not Open
                End Function, 10, "the message box stayed")
        Thread.Sleep(300)
        Return Text
    End Function

    ''' <summary>
    ''' Waits for the input dialog and types Text into it; presses Ok when Ok is enabled, else
    ''' Cancel. Returns whether Ok was pressed.
    ''' </summary>
    Public Shared Function Enter(ByVal Form As FormMain, ByVal Text As String) As Boolean
        Dim Done, Pressed As Boolean
        WaitFor(Function()
                    Program.OnUI(Form, Sub()
                                           Dim Dialog As InputDialog = Application.OpenForms.OfType(Of InputDialog).FirstOrDefault()
                                           If Dialog Is Nothing OrElse Not Dialog.Visible Then Exit Sub
                                           Dialog.Text = Text
                                           Dim Ok As Controls.AdvButton = Find(Of Controls.AdvButton)(Dialog, "Ok")
                                           Pressed = Ok.Enabled
                                           Click(Form, If(Pressed, Ok, Find(Of Controls.AdvButton)(Dialog, "Cancel")), False)
                                           Done = True
                                       End Sub)
                    Return Done
                End Function, 10, "no input dialog")
        Return Pressed
    End Function

End Class

''' <summary>
''' Another leaf of a hub, played by the test with the program's own packet classes: it takes the
''' packets the hub sends and answers a relayed PI{UDP,RELAY} with a UDP PO{RELAY}, as a leaf does.
''' </summary>
Public Class FakeLeaf
    Implements IDisposable

    Private ReadOnly Client As New TcpClient
    Private ReadOnly Udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
    Private ReadOnly Got As New List(Of String)
    Private Sequence As Integer

    Public Sub New(ByVal Hub As IPEndPoint)
        Client.Connect(Hub)
        Dim Stream As NetworkStream = Client.GetStream()
        Write("GNUTELLA CONNECT/0.6" & vbCrLf & "Accept: application/x-gnutella2" & vbCrLf & "X-Ultrapeer: False" & vbCrLf & vbCrLf)
        Dim Reply As String = ""
        Do Until Reply.EndsWith(vbCrLf & vbCrLf)
            Reply &= ChrW(Stream.ReadByte())
        Loop
        Write("GNUTELLA/0.6 200 OK" & vbCrLf & "Content-Type: application/x-gnutella2" & vbCrLf & "X-Ultrapeer: False" & vbCrLf & vbCrLf)
        Dim Reader As New Thread(AddressOf Read)
        Reader.IsBackground = True
        Reader.Start()
    End Sub

    Private Sub Write(ByVal Text As String)
        Client.GetStream().Write(Text.Select(Function(C) CByte(AscW(C))).ToArray(), 0, Text.Length)
    End Sub

    Public Sub Send(ByVal Packet As ClassPacket)
        Packet.SetUpHeader()
        Dim Bytes() As Byte = New ClassPacketMaker().EncodePacket(Packet)
        Client.GetStream().Write(Bytes, 0, Bytes.Length)
    End Sub

    Public Function Received(ByVal Name As String) As Boolean
        SyncLock Got
            Return Got.Contains(Name)
        End SyncLock
    End Function

    Private Sub Read()
        Try
            Dim Stream As NetworkStream = Client.GetStream()
            Dim Buffer(65535) As Byte
            Dim Filled As Integer
            Do
                Dim N As Integer = Stream.Read(Buffer, Filled, Buffer.Length - Filled)
                If N <= 0 Then Exit Do
                Filled += N
                Dim At As Integer = 0
                Do
                    Dim Start As Integer = At
                    Dim Parser As New ClassPacketParser
                    Dim Header As ClassPacketHeader = Parser.ParsePacketHeader(Buffer, At, Filled, "")
                    Dim Packet As ClassPacket = If(Header Is Nothing, Nothing, Parser.ParsePacket(Buffer, At, Filled, Header, Nothing, ""))
                    If Packet Is Nothing Then
                        At = Start
                        Exit Do
                    End If
                    Take(Packet)
                Loop
                Array.Copy(Buffer, At, Buffer, 0, Filled - At)
                Filled -= At
            Loop
        Catch ex As Exception
            ' The link closed.
        End Try
    End Sub

    Private Sub Take(ByVal Packet As ClassPacket)
        SyncLock Got
            Got.Add(Packet.PacketHeader.TypeName)
        End SyncLock
        If Packet.PacketHeader.TypeName = "PI" AndAlso Packet.HasChild("RELAY") AndAlso Packet.HasChild("UDP") Then
            Dim PO As New ClassPacket("PO")
            Dim Relay As New ClassPacket("RELAY")
            Relay.Parent = PO
            PO.ChildPackets.Add(Relay)
            PO.SetUpHeader()
            Dim Body() As Byte = New ClassPacketMaker().EncodePacket(PO)
            Sequence += 1
            Dim Datagram() As Byte = New Byte() {71, 78, 68, 0, 0, CByte(Sequence), 1, 1}.Concat(Body).ToArray()
            Udp.Send(Datagram, Datagram.Length, Packet.GetChildByName("UDP").GetPayloadIPEndPoint())
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Client.Close()
        Udp.Close()
    End Sub

End Class

''' <summary>
''' A server that answers each connection with the same bytes, for the replies no stand-in gives:
''' a handshake a hub would not send, or a web cache reply with a broken line.
''' </summary>
Public Class FixedReply
    Implements IDisposable

    Private ReadOnly Listener As TcpListener
    Public Request As String

    Public Sub New(ByVal Here As IPEndPoint, ByVal Reply As String)
        Listener = New TcpListener(Here)
        Listener.Start()
        Dim T As New Thread(Sub()
                                Try
                                    Do
                                        Using Client As TcpClient = Listener.AcceptTcpClient()
                                            Dim Stream As NetworkStream = Client.GetStream()
                                            Dim Text As String = ""
                                            Do Until Text.EndsWith(vbCrLf & vbCrLf)
                                                Dim B As Integer = Stream.ReadByte()
                                                If B < 0 Then Exit Do
                                                Text &= ChrW(B)
                                            Loop
                                            Request = Text
                                            Stream.Write(Reply.Select(Function(C) CByte(AscW(C))).ToArray(), 0, Reply.Length)
                                            Thread.Sleep(500)
                                        End Using
                                    Loop
                                Catch ex As Exception
                                    ' Stopped.
                                End Try
                            End Sub)
        T.IsBackground = True
        T.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Stop()
    End Sub

End Class
